// Stand-in for the host's mesh object.
namespace Rhino.DocObjects
{
  public class MeshObject : RhinoObject
  {
    internal MeshObject() { }
    public Geometry.Mesh MeshGeometry => (Geometry.Mesh)m_geometry;
    public Geometry.Mesh DuplicateMeshGeometry() { return (Geometry.Mesh)m_geometry.Duplicate(); }
  }
}
