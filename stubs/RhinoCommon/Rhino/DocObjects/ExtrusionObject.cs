// Stand-in for the host's extrusion object.
namespace Rhino.DocObjects
{
  public class ExtrusionObject : RhinoObject
  {
    internal ExtrusionObject() { }
    public Geometry.Extrusion ExtrusionGeometry => (Geometry.Extrusion)m_geometry;
  }
}
