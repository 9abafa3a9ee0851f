// Stand-in for the host's surface object (the document here keeps surfaces as brep objects, so none is made).
namespace Rhino.DocObjects
{
  public class SurfaceObject : RhinoObject
  {
    internal SurfaceObject() { }
    public Geometry.Surface SurfaceGeometry => (Geometry.Surface)m_geometry;
  }
}
