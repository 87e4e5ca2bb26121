/*
 * Tileinfo as sent to clients: counts of background and foreground tiles plus the raw tileinfo
 * bytes.
 */
using System.Runtime.Serialization;

namespace AbiathRPC.Bindings
{
  [DataContract]
  public class TileinfoInformation
  {
    [DataMember]
    public int BackTiles;
    [DataMember]
    public int ForeTiles;
    [DataMember]
    public byte[] TliData;
  }
}
