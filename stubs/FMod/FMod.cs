// Stand-in for FMod, the editor maker's game-file library, which can't be had here.
// It holds only the members this project calls, and really reads and writes its files in a
// plain layout of its own (all numbers little-endian):
//   MAPHEAD:  100 Int32 offsets into GAMEMAPS, one a level slot; 0 where the slot is empty.
//   GAMEMAPS: the text "FMODMAPS", then for each level at its offset: UInt16 width, UInt16 height,
//             name and signature (each an Int32 byte count and UTF-8 bytes), then planes 0, 1
//             and 2, each width*height UInt16 tiles row by row.
//   TILEINFO: for the back tiles, the anim times then the anim offsets (a byte a tile each);
//             then for the fore tiles, eight such runs: anim time, anim offset, top, bottom,
//             solid left, solid right, special, foreground.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace FMod
{
  public class GalaxyLevel
  {
    public uint Width, Height;
    public ushort[,,] Data;
    public string Name = "", Sig = "";

    public GalaxyLevel(uint Width, uint Height)
    {
      this.Width = Width;
      this.Height = Height;
      Data = new ushort[Width, Height, 3];
    }
  }

  public class GalaxyLevels
  {
    public Dictionary<byte, GalaxyLevel> Levels = new Dictionary<byte, GalaxyLevel>();

    /// <summary>
    /// In this stub the Cert and Carmackized arguments are ignored and every level is read as
    /// uncompressed planes in the stub's own layout. A library that honours Carmackized would
    /// expect Carmack-compressed map planes. ToFiles likewise ignores Carmackize and always writes
    /// uncompressed data.
    /// </summary>
    public static GalaxyLevels FromFiles(string GameMaps, string MapHead, VeriMapsCertificate Cert, bool Carmackized)
    {
      var set = new GalaxyLevels();
      using (var head = new BinaryReader(File.OpenRead(MapHead)))
      using (var maps = new BinaryReader(File.OpenRead(GameMaps)))
      {
        if (Encoding.ASCII.GetString(maps.ReadBytes(8)) != "FMODMAPS") throw new InvalidDataException("Not a GAMEMAPS file");
        for (int slot = 0; slot < 100; slot++)
        {
          int offset = head.ReadInt32();
          if (offset == 0) continue;
          maps.BaseStream.Position = offset;
          var level = new GalaxyLevel(maps.ReadUInt16(), maps.ReadUInt16());
          level.Name = Encoding.UTF8.GetString(maps.ReadBytes(maps.ReadInt32()));
          level.Sig = Encoding.UTF8.GetString(maps.ReadBytes(maps.ReadInt32()));
          for (int p = 0; p < 3; p++)
            for (int y = 0; y < level.Height; y++)
              for (int x = 0; x < level.Width; x++)
                level.Data[x, y, p] = maps.ReadUInt16();
          set.Levels[(byte) slot] = level;
        }
      }
      return set;
    }

    public void ToFiles(string GameMaps, string MapHead, bool Carmackize, bool Overwrite)
    {
      if (!Overwrite && (File.Exists(GameMaps) || File.Exists(MapHead))) throw new IOException("The level files already exist");
      var offsets = new int[100];
      using (var maps = new BinaryWriter(File.Create(GameMaps)))
      {
        maps.Write(Encoding.ASCII.GetBytes("FMODMAPS"));
        foreach (var pair in Levels)
        {
          var level = pair.Value;
          offsets[pair.Key] = (int) maps.BaseStream.Position;
          maps.Write((ushort) level.Width);
          maps.Write((ushort) level.Height);
          foreach (var text in new[] { level.Name ?? "", level.Sig ?? "" })
          {
            var bytes = Encoding.UTF8.GetBytes(text);
            maps.Write(bytes.Length);
            maps.Write(bytes);
          }
          for (int p = 0; p < 3; p++)
            for (int y = 0; y < level.Height; y++)
              for (int x = 0; x < level.Width; x++)
                maps.Write(level.Data[x, y, p]);
        }
      }
      using (var head = new BinaryWriter(File.Create(MapHead)))
        foreach (var offset in offsets) head.Write(offset);
    }
  }

  public enum GalaxyTileTop : byte { NotSolid, Solid }
  public enum GalaxyTileBottom : byte { NotSolid, Solid }
  public enum GalaxyTileProps : byte { None, Deadly }

  public class GalaxyBackTile
  {
    public byte AnimTime;
    public sbyte AnimOffset;
  }

  public class GalaxyForeTile : GalaxyBackTile
  {
    public GalaxyTileTop Top;
    public GalaxyTileBottom Bottom;
    public bool SolidLeft, SolidRight, IsForeground;
    public GalaxyTileProps Special;
  }

  public class GalaxyTiles
  {
    public GalaxyBackTile[] BackTiles;
    public GalaxyForeTile[] ForeTiles;

    public static GalaxyTiles FromFile(string Path, int BackCount, int ForeCount)
    {
      using (var stream = File.OpenRead(Path)) return FromFile(stream, BackCount, ForeCount);
    }

    public static GalaxyTiles FromFile(Stream Stream, int BackCount, int ForeCount)
    {
      var runs = new List<byte[]>();
      for (int i = 0; i < 10; i++)
      {
        int count = i < 2 ? BackCount : ForeCount;
        var run = new byte[count];
        if (Stream.Read(run, 0, count) != count) throw new EndOfStreamException("TILEINFO is too short");
        runs.Add(run);
      }
      var tiles = new GalaxyTiles { BackTiles = new GalaxyBackTile[BackCount], ForeTiles = new GalaxyForeTile[ForeCount] };
      for (int t = 0; t < BackCount; t++)
        tiles.BackTiles[t] = new GalaxyBackTile { AnimTime = runs[0][t], AnimOffset = BaseOps.ByteToSByte(runs[1][t]) };
      for (int t = 0; t < ForeCount; t++)
        tiles.ForeTiles[t] = new GalaxyForeTile
        {
          AnimTime = runs[2][t], AnimOffset = BaseOps.ByteToSByte(runs[3][t]), Top = (GalaxyTileTop) runs[4][t],
          Bottom = (GalaxyTileBottom) runs[5][t], SolidLeft = runs[6][t] > 0, SolidRight = runs[7][t] > 0,
          Special = (GalaxyTileProps) runs[8][t], IsForeground = runs[9][t] > 0
        };
      return tiles;
    }

    public void ToFile(string Path)
    {
      using (var stream = File.Create(Path)) ToFile(stream);
    }

    public void ToFile(Stream Stream)
    {
      var runs = new List<Func<GalaxyForeTile, byte>> {
        t => t.AnimTime, t => BaseOps.SByteToByte(t.AnimOffset), t => (byte) t.Top, t => (byte) t.Bottom,
        t => (byte) (t.SolidLeft ? 1 : 0), t => (byte) (t.SolidRight ? 1 : 0), t => (byte) t.Special, t => (byte) (t.IsForeground ? 1 : 0) };
      foreach (var t in BackTiles) Stream.WriteByte(t.AnimTime);
      foreach (var t in BackTiles) Stream.WriteByte(BaseOps.SByteToByte(t.AnimOffset));
      foreach (var run in runs)
        foreach (var t in ForeTiles) Stream.WriteByte(run(t));
      Stream.Flush();
    }
  }

  public static class BaseOps
  {
    public static sbyte ByteToSByte(byte Value) { return unchecked((sbyte) Value); }
    public static byte SByteToByte(sbyte Value) { return unchecked((byte) Value); }
  }

  public enum VeriMapsSignState { NotSigned, Signed, BadSignature }

  public class VeriMapsCertificate
  {
    public string Name;
    public RSAParameters RSA;
  }

  public interface INextGenLevelSet
  {
    byte[] Hash { get; }
    bool HasTileinfo { get; }
    VeriMapsSignState IsVeriMapsSigned { get; }
    Dictionary<byte, GalaxyLevel> Levels { get; set; }
    byte[] SignedHash { get; }
    string Signer { get; }
    VeriMapsCertificate SigningCert { get; set; }
    GalaxyTiles Tileinfo { get; set; }
    int TileSize { get; }
  }
}
