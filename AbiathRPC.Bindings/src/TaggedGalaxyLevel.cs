/*
 * GalaxyLevel with a Guid Tag; wrapping an existing level takes its Data, Sig and Name and assigns
 * a fresh random Tag.
 */
using FMod;
using System;

namespace AbiathRPC.Bindings
{
  public class TaggedGalaxyLevel : GalaxyLevel
  {
    public Guid Tag;

    public TaggedGalaxyLevel(uint Width, uint Height)
      : base(Width, Height)
    {
    }

    public TaggedGalaxyLevel(GalaxyLevel NormalLevel)
      : base(NormalLevel.Width, NormalLevel.Height)
    {
      this.Data = NormalLevel.Data;
      this.Sig = NormalLevel.Sig;
      this.Name = NormalLevel.Name;
      this.Tag = Guid.NewGuid();
    }
  }
}
