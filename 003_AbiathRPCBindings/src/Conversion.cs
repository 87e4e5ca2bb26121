using FMod;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace AbiathRPC.Bindings
{
  [StandardModule]
  public sealed class Conversion
  {
    public static Dictionary<byte, GalaxyLevel> GalaxyLevelsFromLevelInfo(Dictionary<int, LevelInformation> LevelSet)
    {
      Dictionary<byte, GalaxyLevel> dictionary = new Dictionary<byte, GalaxyLevel>();
      Dictionary<int, LevelInformation>.Enumerator enumerator = LevelSet.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          KeyValuePair<int, LevelInformation> current = enumerator.Current;
          dictionary.Add(checked ((byte) current.Key), (GalaxyLevel) TaggedLevelFromLevelInfo(current.Value));
        }
      }
      finally
      {
        enumerator.Dispose();
      }
      return dictionary;
    }

    public static TaggedGalaxyLevel TaggedLevelFromLevelInfo(LevelInformation Level)
    {
      TaggedGalaxyLevel taggedGalaxyLevel = new TaggedGalaxyLevel(checked ((uint) Level.Width), checked ((uint) Level.Height));
      int num = 0;
      do
      {
        Conversion.CopyPlaneToGalaxyLevel((GalaxyLevel) taggedGalaxyLevel, checked ((byte) num), Level.Data, checked ((int) (num * (long) taggedGalaxyLevel.Width * (long) taggedGalaxyLevel.Height)));
        checked { ++num; }
      }
      while (num <= 2);
      ((GalaxyLevel) taggedGalaxyLevel).Sig = Level.Signature;
      ((GalaxyLevel) taggedGalaxyLevel).Name = Level.Name;
      taggedGalaxyLevel.Tag = new Guid(Level.UniqueID);
      return taggedGalaxyLevel;
    }

    public static LevelInformation LevelInfoFromRealLevel(GalaxyLevel Level)
    {
      LevelInformation levelInformation = new LevelInformation();
      levelInformation.Name = ((GalaxyLevel) Level).Name;
      levelInformation.Signature = ((GalaxyLevel) Level).Sig;
      levelInformation.Width = checked ((int) ((GalaxyLevel) Level).Width);
      levelInformation.Height = checked ((int) ((GalaxyLevel) Level).Height);
      ushort[] numArray = new ushort[checked (levelInformation.Width * levelInformation.Height * 3 - 1 + 1)];
      int num = 0;
      do
      {
        Conversion.CopyPlaneFromGalaxyLevel((GalaxyLevel) Level, checked ((byte) num), numArray, checked (num * levelInformation.Width * levelInformation.Height));
        checked { ++num; }
      }
      while (num <= 2);
      levelInformation.Data = numArray;
      return levelInformation;
    }

    public static void CopyPlaneToGalaxyLevel(GalaxyLevel Level, byte Plane, ushort[] Source, int Start)
    {
      long num1 = checked ((long) ((GalaxyLevel) Level).Height - 1L);
      long index1 = 0L;
      while (index1 <= num1)
      {
        long num2 = checked ((long) ((GalaxyLevel) Level).Width - 1L);
        long index2 = 0L;
        while (index2 <= num2)
        {
          Level.Data[checked ((int) index2), checked ((int) index1), checked ((int) Plane)] = Source[checked ((int) ((long) Start + index1 * (long) ((GalaxyLevel) Level).Width + index2))];
          checked { ++index2; }
        }
        checked { ++index1; }
      }
    }

    public static void CopyPlaneFromGalaxyLevel(GalaxyLevel Level, byte Plane, ushort[] Target, int Start)
    {
      long num1 = checked ((long) ((GalaxyLevel) Level).Height - 1L);
      long index1 = 0L;
      while (index1 <= num1)
      {
        long num2 = checked ((long) ((GalaxyLevel) Level).Width - 1L);
        long index2 = 0L;
        while (index2 <= num2)
        {
          Target[checked ((int) ((long) Start + index1 * (long) ((GalaxyLevel) Level).Width + index2))] = checked ((ushort) Level.Data[checked ((int) index2), checked ((int) index1), checked ((int) Plane)]);
          checked { ++index2; }
        }
        checked { ++index1; }
      }
    }

    public static GalaxyBackTile BytesToTileinfoEntry(byte[] Data)
    {
      GalaxyBackTile galaxyBackTile = Data.Length == 2 ? new GalaxyBackTile() : (GalaxyBackTile) new GalaxyForeTile();
      galaxyBackTile.AnimTime = Data[0];
      galaxyBackTile.AnimOffset = BaseOps.ByteToSByte(Data[1]);
      if (Data.Length == 8)
      {
        GalaxyForeTile galaxyForeTile = (GalaxyForeTile) galaxyBackTile;
        galaxyForeTile.Top = (GalaxyTileTop) Data[2];
        galaxyForeTile.Bottom = (GalaxyTileBottom) Data[3];
        galaxyForeTile.SolidLeft = (int) Data[4] > 0;
        galaxyForeTile.SolidRight = (int) Data[5] > 0;
        galaxyForeTile.Special = (GalaxyTileProps) Data[6];
        galaxyForeTile.IsForeground = (int) Data[7] > 0;
      }
      return galaxyBackTile;
    }

    public static byte[] BytesFromTileinfoEntry(GalaxyBackTile Tileinfo)
    {
      byte[] numArray = new byte[checked (((object) Tileinfo is GalaxyForeTile ? 7 : 1) + 1)];
      numArray[0] = Tileinfo.AnimTime;
      numArray[1] = BaseOps.SByteToByte(Tileinfo.AnimOffset);
      if (numArray.Length > 2)
      {
        GalaxyForeTile galaxyForeTile = (GalaxyForeTile) Tileinfo;
        numArray[2] = (byte) galaxyForeTile.Top;
        numArray[3] = (byte) galaxyForeTile.Bottom;
        numArray[4] = checked ((byte) (galaxyForeTile.SolidLeft ? 1 : 0));
        numArray[5] = checked ((byte) (galaxyForeTile.SolidRight ? 1 : 0));
        numArray[6] = (byte) galaxyForeTile.Special;
        numArray[7] = checked ((byte) (galaxyForeTile.IsForeground ? 1 : 0));
      }
      return numArray;
    }
  }
}
