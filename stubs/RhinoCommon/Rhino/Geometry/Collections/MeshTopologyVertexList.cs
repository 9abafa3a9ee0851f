// Stand-in for the host's mesh topology vertices. A topology vertex is named by the first mesh
// vertex at its position (the same index the topology edge list uses).
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class MeshTopologyVertexList : IEnumerable<Point3f>
  {
    readonly Mesh m_mesh;
    internal MeshTopologyVertexList(Mesh mesh) { m_mesh = mesh; }
    /// <summary>The number of distinct vertex positions.</summary>
    public int Count { get { int n = 0; for (int i = 0; i < m_mesh.m_vertices.Count; i++) if (m_mesh.TopologyIndex(i) == i) n++; return n; } }
    /// <summary>The position of a topology vertex.</summary>
    public Point3f this[int topologyVertexIndex] => (Point3f)m_mesh.m_vertices[topologyVertexIndex];
    /// <summary>The positions of the topology vertices, each once.</summary>
    public IEnumerator<Point3f> GetEnumerator()
    {
      for (int i = 0; i < m_mesh.m_vertices.Count; i++)
        if (m_mesh.TopologyIndex(i) == i) yield return (Point3f)m_mesh.m_vertices[i];
    }
    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    /// <summary>The topology vertex of a mesh vertex.</summary>
    public int TopologyVertexIndex(int vertexIndex) { return m_mesh.TopologyIndex(vertexIndex); }
    /// <summary>The mesh vertices that share the position of a topology vertex.</summary>
    public int[] MeshVertexIndices(int topologyVertexIndex)
    {
      var list = new List<int>();
      if (topologyVertexIndex < 0 || topologyVertexIndex >= m_mesh.m_vertices.Count) return list.ToArray();
      var p = m_mesh.m_vertices[topologyVertexIndex];
      for (int i = 0; i < m_mesh.m_vertices.Count; i++) if (m_mesh.m_vertices[i] == p) list.Add(i);
      return list.ToArray();
    }
  }
}
