// Stand-in for the host's list of a mesh's n-gons.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class MeshNgonList : IEnumerable<MeshNgon>
  {
    readonly Mesh m_mesh;
    internal MeshNgonList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_ngons.Count;
    public MeshNgon this[int index] => m_mesh.m_ngons[index];
    /// <summary>Adds the n-gon; answers its index, or -1 when it names a face or vertex the mesh lacks.</summary>
    public int AddNgon(MeshNgon ngon)
    {
      if (ngon == null) return -1;
      foreach (var f in ngon.FaceIndexList()) if (f >= m_mesh.m_faces.Count) return -1;
      foreach (var v in ngon.BoundaryVertexIndexList()) if (v >= m_mesh.m_vertices.Count) return -1;
      m_mesh.m_ngons.Add(ngon);
      return m_mesh.m_ngons.Count - 1;
    }
    /// <summary>The index of the n-gon the face belongs to, or -1 when it belongs to none.</summary>
    public int NgonIndexFromFaceIndex(int meshFaceIndex)
    {
      for (int i = 0; i < m_mesh.m_ngons.Count; i++)
        foreach (var f in m_mesh.m_ngons[i].FaceIndexList()) if (f == meshFaceIndex) return i;
      return -1;
    }
    public void Clear() { m_mesh.m_ngons.Clear(); }
    public IEnumerator<MeshNgon> GetEnumerator() { return m_mesh.m_ngons.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
