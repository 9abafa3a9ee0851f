// Stand-in for the host's subdivision display settings: the display mesh density.
using System;

namespace Rhino.Geometry
{
  public class SubDDisplayParameters
  {
    /// <summary>The display mesh densities: each step divides the faces once more.</summary>
    public enum Density : uint
    {
      UnsetDensity = 0,
      ExtraCoarse = 1,
      Coarse = 2,
      Medium = 3,
      Fine = 4,
      ExtraFine = 5,
      MaximumDensity = 6
    }

    /// <summary>The density brought into the range from the coarsest to the finest.</summary>
    public static uint ClampDisplayDensity(uint displayDensity)
    {
      return Math.Max((uint)Density.ExtraCoarse, Math.Min((uint)Density.MaximumDensity, displayDensity));
    }

    public uint DisplayDensity { get; set; } = (uint)Density.Medium;
  }
}
