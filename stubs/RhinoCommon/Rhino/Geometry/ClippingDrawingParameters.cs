// Stand-in for the host's clipping drawing settings: what a clipping drawing is made of.
namespace Rhino.Geometry
{
  public class ClippingDrawingParameters
  {
    public ClippingDrawingProjection Projection { get; set; } = ClippingDrawingProjection.Parallel;
    /// <summary>The edges seen behind the plane.</summary>
    public bool Background { get; set; } = true;
    public bool HiddenCurves { get; set; } = true;
    public bool TangentCurves { get; set; } = true;
    public bool Silhouettes { get; set; } = true;
    public bool SectionHatches { get; set; } = true;
    public bool SectionSurfaces { get; set; }
    public bool Annotations { get; set; } = true;
    public ClippingDrawingAttributesSource AttributesSource { get; set; } = ClippingDrawingAttributesSource.FromOutputLayers;
  }
}
