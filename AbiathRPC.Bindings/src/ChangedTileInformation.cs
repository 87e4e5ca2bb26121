/*
 * Data contract for one tile edit: its position, plane, and the tile value before and after the
 * change.
 */
using System.Runtime.Serialization;

namespace AbiathRPC.Bindings
{
  [DataContract]
  public class ChangedTileInformation
  {
    [DataMember]
    public ushort X;
    [DataMember]
    public ushort Y;
    [DataMember]
    public byte Plane;
    [DataMember]
    public ushort OldTile;
    [DataMember]
    public ushort NewTile;
  }
}
