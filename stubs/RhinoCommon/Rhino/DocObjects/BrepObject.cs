// Stand-in for the host's brep object.
namespace Rhino.DocObjects
{
  public class BrepObject : RhinoObject
  {
    internal BrepObject() { }
    public Geometry.Brep BrepGeometry => (Geometry.Brep)m_geometry;
    public Geometry.Brep DuplicateBrepGeometry() { return (Geometry.Brep)m_geometry.Duplicate(); }
  }
}
