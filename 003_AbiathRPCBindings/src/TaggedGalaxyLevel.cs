using FMod;
using System;
using System.Runtime.CompilerServices;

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
      ((GalaxyLevel) this).Data = NormalLevel.Data;
      ((GalaxyLevel) this).Sig = NormalLevel.Sig;
      ((GalaxyLevel) this).Name = NormalLevel.Name;
      this.Tag = Guid.NewGuid();
    }
  }
}
