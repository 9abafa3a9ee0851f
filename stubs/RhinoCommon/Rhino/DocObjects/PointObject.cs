// Stand-in for the host's point object.
namespace Rhino.DocObjects
{
  public class PointObject : RhinoObject
  {
    internal PointObject() { }
    public Geometry.Point PointGeometry => (Geometry.Point)m_geometry;
    public Geometry.Point DuplicatePointGeometry() { return (Geometry.Point)m_geometry.Duplicate(); }
  }
}
