// Stand-in for the host's source curve of a hidden-line drawing (an edge, boundary or wire of an object).
namespace Rhino.Geometry
{
  public class HiddenLineDrawingObjectCurve
  {
    internal HiddenLineDrawingObjectCurve(HiddenLineDrawingObject source, SilhouetteType type, ComponentIndex sourceComponent) { SourceObject = source; SilhouetteType = type; SourceObjectComponentIndex = sourceComponent; }
    public HiddenLineDrawingObject SourceObject { get; }
    public SilhouetteType SilhouetteType { get; }
    /// <summary>The edge of the source object the curve comes from (brep edge or mesh topology edge; unset for curves).</summary>
    public ComponentIndex SourceObjectComponentIndex { get; }
    internal readonly System.Collections.Generic.List<HiddenLineDrawingSegment> m_segments = new System.Collections.Generic.List<HiddenLineDrawingSegment>();
    /// <summary>The drawing's segments of this curve.</summary>
    public HiddenLineDrawingSegment[] Segments => m_segments.ToArray();
    public bool IsValid => m_segments.Count > 0;
    /// <summary>Curves seen end-on are left out of the drawing, so no curve of it is projecting.</summary>
    public bool IsProjecting => false;
    /// <summary>The clipping plane a section curve comes from; -1 for other curves (sections are not made here).</summary>
    public int ClippingPlaneIndex => -1;
  }
}
