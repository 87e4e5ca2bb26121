/*
 * Service contract for a per-client editing session: a client signs on by name, authenticates by
 * challenge or password, downloads levels, tilesets and tileinfo, then sends edits, while the
 * server pushes changes back through the IAbiathRpcClient callback channel. SessionMode.Required
 * binds all calls from one client to a single session.
 */
using System.Collections.Generic;
using System.ServiceModel;

namespace AbiathRPC.Bindings
{
  [ServiceContract(CallbackContract = typeof (IAbiathRpcClient), SessionMode = SessionMode.Required)]
  public interface IAbiathRpcServer
  {
    [OperationContract(IsInitiating = true)]
    AuthenticationOptions SignOn(string Name);

    /// <summary>
    /// Marked terminating, so the session closes once this call completes.
    /// </summary>
    [OperationContract(IsTerminating = true)]
    void SignOff();

    [OperationContract]
    bool AuthenticateVeriMaps(byte[] Mixin, byte[] SignedPayload);

    [OperationContract]
    bool AuthenticatePassword(string Password);

    /// <summary>
    /// Conversion.GalaxyLevelsFromLevelInfo narrows these keys to byte, so they must fit 0–255.
    /// </summary>
    [OperationContract]
    Dictionary<int, LevelInformation> DownloadAllLevels();

    [OperationContract]
    List<byte[]> DownloadTilesets();

    [OperationContract]
    string DownloadAdepsFragment();

    [OperationContract]
    TileinfoInformation DownloadTileinfo();

    [OperationContract]
    string GetServerVersion(string ClientVer);

    [OperationContract]
    void UpdateTiles(byte[] LevelID, List<ChangedTileInformation> Info);

    [OperationContract]
    void UpdatePlanes(byte[] LevelID, Dictionary<byte, ushort[]> Info);

    [OperationContract]
    bool DeleteLevel(byte[] ID);

    /// <summary>
    /// Returns a byte array identifying the new level, the same type the other level operations
    /// take as an ID.
    /// </summary>
    [OperationContract]
    byte[] CreateLevel(byte Position, LevelInformation Info);

    [OperationContract]
    void UpdateTileinfo(ushort TileID, byte[] NewProps);

    [OperationContract]
    PasswordChangeStatus ChangePassword(string CurrentPass, string NewPass);

    [OperationContract]
    bool GetAccessLevel();

    [OperationContract]
    List<UserAccount> AdminGetUsers();

    [OperationContract]
    void AdminDeleteUser(string Username);

    [OperationContract]
    bool AdminCreateUser(string Username, string Password, bool IsAdmin);

    [OperationContract]
    void AdminResetUserPassword(string Username, string NewPassword);

    [OperationContract]
    void AdminSetUserAccess(string Username, bool IsAdmin);
  }
}
