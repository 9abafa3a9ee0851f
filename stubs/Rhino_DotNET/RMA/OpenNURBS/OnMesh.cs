// Stand-in for the older host API's mesh, over the newer API's mesh.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnMesh : OnGeometry, IOnMesh
  {
    public OnMesh() : base(new Mesh()) { }
    public OnMesh(Mesh mesh) : base(mesh) { }
    public OnMesh(IOnMesh other) : base(((OnGeometry)other).m_geometry.Duplicate()) { }
    internal Mesh Mesh => (Mesh)m_geometry;
    public OnMesh Duplicate() { return (OnMesh)DuplicateGeometry(); }
    /// <summary>
    /// Any vertex colour makes this true here, unlike openNURBS, which also needs exactly one
    /// colour per vertex.
    /// </summary>
    public bool HasVertexColors() { return Mesh.VertexColors.Count > 0; }
    public int VertexCount() { return Mesh.Vertices.Count; }
    public int FaceCount() { return Mesh.Faces.Count; }
    public bool SetVertex(int index, IOn3dPoint point) { return Mesh.Vertices.SetVertex(index, new Point3d(point.x, point.y, point.z)); }
    public bool SetQuad(int index, int a, int b, int c, int d) { while (Mesh.Faces.Count <= index) Mesh.Faces.AddFace(0, 0, 0); Mesh.Faces.SetFace(index, a, b, c, d); return true; }
    public bool SetTriangle(int index, int a, int b, int c) { while (Mesh.Faces.Count <= index) Mesh.Faces.AddFace(0, 0, 0); Mesh.Faces.SetFace(index, a, b, c); return true; }
    public bool ComputeVertexNormals() { return Mesh.Normals.ComputeNormals(); }
    public bool IsClosed() { return Mesh.IsClosed; }
  }
}
