// Stand-in for the host's ribbon offset settings.
namespace Rhino.Geometry
{
  public class RibbonOffsetParameters
  {
    public double OffsetDistance { get; set; }
    /// <summary>The point on the side the curve is offset toward.</summary>
    public Point3d OffsetLocation { get; set; } = Point3d.Unset;
    public double OffsetTolerance { get; set; } = 0.001;
    /// <summary>The radius of blends at the offset's corners (corners stay sharp here).</summary>
    public double BlendRadius { get; set; }
    public bool AlignCrossSections { get; set; }
    public RibbonOffsetSurfaceMethod RibbonSurfaceGenerationMethod { get; set; } = RibbonOffsetSurfaceMethod.V7Legacy;
  }
}
