// Stand-in for the host's mesh topology edges (edges between distinct vertex positions).
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Collections
{
  public class MeshTopologyEdgeList
  {
    readonly Mesh m_mesh;
    readonly List<KeyValuePair<(int, int), List<int>>> m_edges;
    internal MeshTopologyEdgeList(Mesh mesh) { m_mesh = mesh; m_edges = mesh.EdgeUses().ToList(); }
    public int Count => m_edges.Count;
    public Line EdgeLine(int topologyEdgeIndex)
    {
      var k = m_edges[topologyEdgeIndex].Key;
      return new Line(m_mesh.m_vertices[k.Item1], m_mesh.m_vertices[k.Item2]);
    }
    public int[] GetConnectedFaces(int topologyEdgeIndex) { return m_edges[topologyEdgeIndex].Value.ToArray(); }
    public IndexPair GetTopologyVertices(int topologyEdgeIndex) { var k = m_edges[topologyEdgeIndex].Key; return new IndexPair(k.Item1, k.Item2); }
    public bool IsNgonInterior(int topologyEdgeIndex) { return false; }
    /// <summary>Whether the faces along the edge use separate vertices (at the same positions) at its ends.</summary>
    public bool IsEdgeUnwelded(int topologyEdgeIndex)
    {
      var k = m_edges[topologyEdgeIndex].Key;
      var ends = m_edges[topologyEdgeIndex].Value.Select(f => m_mesh.m_faces[f].Indices().Where(v => m_mesh.TopologyIndex(v) == k.Item1 || m_mesh.TopologyIndex(v) == k.Item2).OrderBy(v => m_mesh.TopologyIndex(v)).ToArray()).ToList();
      return ends.Any(e => !e.SequenceEqual(ends[0]));
    }
    /// <summary>The topology edges around a face.</summary>
    public int[] GetEdgesForFace(int faceIndex)
    {
      var list = new List<int>();
      for (int i = 0; i < m_edges.Count; i++) if (m_edges[i].Value.Contains(faceIndex)) list.Add(i);
      return list.ToArray();
    }
  }
}
