// Stand-in for the host's source curve of a hidden-line drawing (an edge, boundary or wire of an object).
namespace Rhino.Geometry
{
  public class HiddenLineDrawingObjectCurve
  {
    internal HiddenLineDrawingObjectCurve(HiddenLineDrawingObject source, SilhouetteType type) { SourceObject = source; SilhouetteType = type; }
    public HiddenLineDrawingObject SourceObject { get; }
    public SilhouetteType SilhouetteType { get; }
    /// <summary>The clipping plane a section curve comes from; -1 for other curves (sections are not made here).</summary>
    public int ClippingPlaneIndex => -1;
  }
}
