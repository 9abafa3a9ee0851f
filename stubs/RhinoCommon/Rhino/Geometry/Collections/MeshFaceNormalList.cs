// Stand-in for the host's mesh face normals.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class MeshFaceNormalList : IEnumerable<Vector3f>
  {
    readonly Mesh m_mesh;
    internal MeshFaceNormalList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_face_normals.Count;
    public Vector3f this[int index] { get { return m_mesh.m_face_normals[index]; } set { m_mesh.m_face_normals[index] = value; } }
    public bool ComputeFaceNormals()
    {
      m_mesh.m_face_normals.Clear();
      for (int fi = 0; fi < m_mesh.m_faces.Count; fi++)
      {
        var n = Brep.PolygonNormal(m_mesh.FacePoints(fi));
        n.Unitize();
        m_mesh.m_face_normals.Add((Vector3f)n);
      }
      return true;
    }
    public IEnumerator<Vector3f> GetEnumerator() { return m_mesh.m_face_normals.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
