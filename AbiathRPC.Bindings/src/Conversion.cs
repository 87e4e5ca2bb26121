/*
 * Translates between LevelInformation, whose Data is one flat ushort array holding three planes
 * back to back, and GalaxyLevel objects indexed as Data[x, y, plane]. Whole level sets go through
 * TaggedLevelFromLevelInfo, which fills each plane with CopyPlaneToGalaxyLevel, and
 * LevelInfoFromRealLevel reverses this with CopyPlaneFromGalaxyLevel. The last two methods unpack
 * and pack tileinfo records: two bytes for a background tile and eight for a foreground tile. Size
 * and index conversions are checked, so out-of-range values throw OverflowException instead of
 * wrapping.
 */
using FMod;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;

namespace AbiathRPC.Bindings
{
  [StandardModule]
  public sealed class Conversion
  {
    /// <summary>
    /// Keys must be 0–255 because they are narrowed to byte with overflow checking; every value is
    /// a TaggedGalaxyLevel.
    /// </summary>
    public static Dictionary<byte, GalaxyLevel> GalaxyLevelsFromLevelInfo(Dictionary<int, LevelInformation> LevelSet)
    {
      Dictionary<byte, GalaxyLevel> levels = new Dictionary<byte, GalaxyLevel>();
      foreach (KeyValuePair<int, LevelInformation> entry in LevelSet)
        levels.Add(checked ((byte) entry.Key), TaggedLevelFromLevelInfo(entry.Value));
      return levels;
    }

    public static TaggedGalaxyLevel TaggedLevelFromLevelInfo(LevelInformation Level)
    {
      TaggedGalaxyLevel taggedGalaxyLevel = new TaggedGalaxyLevel(checked ((uint) Level.Width), checked ((uint) Level.Height));
      // Each plane takes Width*Height entries, so plane p starts at p*Width*Height, multiplied in
      // long before narrowing; for a 10x8 level the offsets are 0, 80 and 160, and Data needs at
      // least 240 entries.
      for (int plane = 0; plane <= 2; plane++)
        CopyPlaneToGalaxyLevel(taggedGalaxyLevel, checked ((byte) plane), Level.Data, checked ((int) (plane * (long) taggedGalaxyLevel.Width * taggedGalaxyLevel.Height)));
      taggedGalaxyLevel.Sig = Level.Signature;
      taggedGalaxyLevel.Name = Level.Name;
      // The Guid constructor requires UniqueID to be exactly 16 bytes.
      taggedGalaxyLevel.Tag = new Guid(Level.UniqueID);
      return taggedGalaxyLevel;
    }

    public static LevelInformation LevelInfoFromRealLevel(GalaxyLevel Level)
    {
      LevelInformation levelInformation = new LevelInformation();
      levelInformation.Name = Level.Name;
      levelInformation.Signature = Level.Sig;
      levelInformation.Width = checked ((int) Level.Width);
      levelInformation.Height = checked ((int) Level.Height);
      ushort[] data = new ushort[checked (levelInformation.Width * levelInformation.Height * 3)];
      for (int plane = 0; plane <= 2; plane++)
        CopyPlaneFromGalaxyLevel(Level, checked ((byte) plane), data, checked (plane * levelInformation.Width * levelInformation.Height));
      levelInformation.Data = data;
      return levelInformation;
    }

    /// <summary>
    /// Row-major layout: cell (x, y) is at Start + y*Width + x, so in a 10-wide level on plane 1
    /// (Start 80), cell (3, 2) maps to 103.
    /// </summary>
    public static void CopyPlaneToGalaxyLevel(GalaxyLevel Level, byte Plane, ushort[] Source, int Start)
    {
      for (int y = 0; y < Level.Height; y++)
        for (int x = 0; x < Level.Width; x++)
          Level.Data[x, y, Plane] = Source[checked ((int) (Start + y * Level.Width + x))];
    }

    public static void CopyPlaneFromGalaxyLevel(GalaxyLevel Level, byte Plane, ushort[] Target, int Start)
    {
      for (int y = 0; y < Level.Height; y++)
        for (int x = 0; x < Level.Width; x++)
          Target[checked ((int) (Start + y * Level.Width + x))] = Level.Data[x, y, Plane];
    }

    public static GalaxyBackTile BytesToTileinfoEntry(byte[] Data)
    {
      // A 2-byte record becomes a background tile; any other length creates a foreground tile,
      // whose extra properties are read only when the record is exactly 8 bytes.
      GalaxyBackTile galaxyBackTile = Data.Length == 2 ? new GalaxyBackTile() : new GalaxyForeTile();
      galaxyBackTile.AnimTime = Data[0];
      galaxyBackTile.AnimOffset = BaseOps.ByteToSByte(Data[1]);
      // Bytes 2 to 7 hold top, bottom, left and right solidity, special properties and the
      // foreground flag; any nonzero flag byte reads as true.
      if (Data.Length == 8)
      {
        GalaxyForeTile galaxyForeTile = (GalaxyForeTile) galaxyBackTile;
        galaxyForeTile.Top = (GalaxyTileTop) Data[2];
        galaxyForeTile.Bottom = (GalaxyTileBottom) Data[3];
        galaxyForeTile.SolidLeft = Data[4] > 0;
        galaxyForeTile.SolidRight = Data[5] > 0;
        galaxyForeTile.Special = (GalaxyTileProps) Data[6];
        galaxyForeTile.IsForeground = Data[7] > 0;
      }
      return galaxyBackTile;
    }

    public static byte[] BytesFromTileinfoEntry(GalaxyBackTile Tileinfo)
    {
      // Inverse of BytesToTileinfoEntry: a foreground tile yields 8 bytes, anything else 2, with
      // flags written as 0 or 1.
      byte[] bytes = new byte[Tileinfo is GalaxyForeTile ? 8 : 2];
      bytes[0] = Tileinfo.AnimTime;
      bytes[1] = BaseOps.SByteToByte(Tileinfo.AnimOffset);
      if (bytes.Length > 2)
      {
        GalaxyForeTile galaxyForeTile = (GalaxyForeTile) Tileinfo;
        bytes[2] = (byte) galaxyForeTile.Top;
        bytes[3] = (byte) galaxyForeTile.Bottom;
        bytes[4] = (byte) (galaxyForeTile.SolidLeft ? 1 : 0);
        bytes[5] = (byte) (galaxyForeTile.SolidRight ? 1 : 0);
        bytes[6] = (byte) galaxyForeTile.Special;
        bytes[7] = (byte) (galaxyForeTile.IsForeground ? 1 : 0);
      }
      return bytes;
    }
  }
}
