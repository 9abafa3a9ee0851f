// Stand-in for the host's mesh vertex normals: averages of the face normals.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class MeshVertexNormalList : IEnumerable<Vector3f>
  {
    readonly Mesh m_mesh;
    internal MeshVertexNormalList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_normals.Count;
    public Vector3f this[int index] { get { return m_mesh.m_normals[index]; } set { m_mesh.m_normals[index] = value; } }
    public int Add(Vector3f normal) { m_mesh.m_normals.Add(normal); return Count - 1; }
    public int Add(Vector3d normal) { return Add((Vector3f)normal); }
    public int Add(double x, double y, double z) { return Add(new Vector3d(x, y, z)); }
    public void Clear() { m_mesh.m_normals.Clear(); }
    public bool ComputeNormals()
    {
      var sums = new Vector3d[m_mesh.m_vertices.Count];
      for (int fi = 0; fi < m_mesh.m_faces.Count; fi++)
      {
        var n = Brep.PolygonNormal(m_mesh.FacePoints(fi));
        n.Unitize();
        foreach (var v in m_mesh.m_faces[fi].Indices()) sums[v] += n;
      }
      m_mesh.m_normals.Clear();
      foreach (var s in sums) { var n = s; n.Unitize(); m_mesh.m_normals.Add((Vector3f)n); }
      return true;
    }
    public IEnumerator<Vector3f> GetEnumerator() { return m_mesh.m_normals.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
