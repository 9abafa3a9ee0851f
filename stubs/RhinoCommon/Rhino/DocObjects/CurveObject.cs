// Stand-in for the host's curve object.
namespace Rhino.DocObjects
{
  public class CurveObject : RhinoObject
  {
    internal CurveObject() { }
    public Geometry.Curve CurveGeometry => (Geometry.Curve)m_geometry;
    public Geometry.Curve DuplicateCurveGeometry() { return (Geometry.Curve)m_geometry.Duplicate(); }
  }
}
