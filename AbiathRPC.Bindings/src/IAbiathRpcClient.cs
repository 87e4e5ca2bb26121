/*
 * Callback contract through which the server pushes edits to a client, mirroring the server's
 * update and level operations.
 */
using System.Collections.Generic;
using System.ServiceModel;

namespace AbiathRPC.Bindings
{
  [ServiceContract]
  public interface IAbiathRpcClient
  {
    /// <summary>
    /// Ping is the only call here that waits for a reply; the others are one-way, so the server
    /// receives no result from them.
    /// </summary>
    [OperationContract]
    int Ping();

    [OperationContract(IsOneWay = true)]
    void TilesChanged(byte[] LevelID, List<ChangedTileInformation> Info);

    [OperationContract(IsOneWay = true)]
    void PlanesChanged(byte[] LevelID, Dictionary<byte, ushort[]> Info);

    [OperationContract(IsOneWay = true)]
    void LevelDeleted(byte[] ID);

    [OperationContract(IsOneWay = true)]
    void LevelCreated(byte Position, LevelInformation Info);

    [OperationContract(IsOneWay = true)]
    void TileinfoChanged(ushort TileID, byte[] NewProps);
  }
}
