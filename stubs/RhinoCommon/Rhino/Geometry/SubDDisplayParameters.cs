// Stand-in for the host's subdivision display settings: the display mesh density.
using System;

namespace Rhino.Geometry
{
  public class SubDDisplayParameters : IDisposable
  {
    /// <summary>The display mesh densities: each step divides the faces once more.</summary>
    public enum Density : uint
    {
      UnsetDensity = 0,
      ExtraCoarse = 1,
      Coarse = 2,
      CoarseDensity = Coarse,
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

    uint m_density = (uint)Density.Medium;
    /// <summary>The density used for the given subdivision object (the same for every object here).</summary>
    public uint DisplayDensity(SubD subd) { return m_density; }
    /// <summary>True when the density counts divisions per face regardless of the object's face count.</summary>
    public bool DisplayDensityIsAbsolute { get; private set; }
    /// <summary>True when the density adapts to the object's face count (the opposite of absolute).</summary>
    public bool DisplayDensityIsAdaptive => !DisplayDensityIsAbsolute;
    public void SetAdaptiveDisplayDensity(uint adaptiveDisplayDensity) { m_density = ClampDisplayDensity(adaptiveDisplayDensity); DisplayDensityIsAbsolute = false; }
    public void SetAbsoluteDisplayDensity(uint absoluteDisplayDensity) { m_density = ClampDisplayDensity(absoluteDisplayDensity); DisplayDensityIsAbsolute = true; }
    public static SubDDisplayParameters CreateFromDisplayDensity(uint adaptiveSubDDisplayDensity) { var p = new SubDDisplayParameters(); p.SetAdaptiveDisplayDensity(adaptiveSubDDisplayDensity); return p; }
    public static SubDDisplayParameters CreateFromAbsoluteDisplayDensity(uint absoluteSubDDisplayDensity) { var p = new SubDDisplayParameters(); p.SetAbsoluteDisplayDensity(absoluteSubDDisplayDensity); return p; }
    public SubDComponentLocation MeshLocation { get; set; } = SubDComponentLocation.Surface;
    internal SubDDisplayParameters Duplicate() { return (SubDDisplayParameters)MemberwiseClone(); }
    public void Dispose() { }
  }
}
