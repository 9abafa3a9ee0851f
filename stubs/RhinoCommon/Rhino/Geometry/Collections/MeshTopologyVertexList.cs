// Stand-in for the host's mesh topology vertices. A topology vertex is named by the first mesh
// vertex at its position (the same index the topology edge list uses).
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class MeshTopologyVertexList
  {
    readonly Mesh m_mesh;
    internal MeshTopologyVertexList(Mesh mesh) { m_mesh = mesh; }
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
