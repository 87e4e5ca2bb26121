/*
 * Wire form of a level: size, name, signature, an ID, and three tile planes stored back to back in
 * Data.
 */
using System.Runtime.Serialization;

namespace AbiathRPC.Bindings
{
  [DataContract]
  public class LevelInformation
  {
    [DataMember]
    public int Width;
    [DataMember]
    public int Height;
    [DataMember]
    public string Name;
    [DataMember]
    public string Signature;
    [DataMember]
    public ushort[] Data;
    [DataMember]
    public byte[] UniqueID;

    /// <summary>
    /// Index is Plane*Width*Height + Y*Width + X; for a 10x8 level, (3, 2) on plane 1 is entry 103.
    /// </summary>
    public ushort GetTile(int X, int Y, int Plane)
    {
      return this.Data[checked (Plane * this.Width * this.Height + Y * this.Width + X)];
    }

    public void SetTile(int X, int Y, int Plane, ushort NewValue)
    {
      this.Data[checked (Plane * this.Width * this.Height + Y * this.Width + X)] = NewValue;
    }
  }
}
