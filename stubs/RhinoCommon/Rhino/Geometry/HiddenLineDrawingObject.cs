// Stand-in for the host's record of one object added to a hidden-line drawing.
namespace Rhino.Geometry
{
  public class HiddenLineDrawingObject
  {
    internal HiddenLineDrawingObject(GeometryBase geometry, object tag) { Geometry = geometry; Tag = tag; }
    public GeometryBase Geometry { get; }
    public object Tag { get; }
    /// <summary>The clipping planes that cut only this object (null: the drawing's planes).</summary>
    internal System.Collections.Generic.List<Plane> m_clipping_planes;
  }
}
