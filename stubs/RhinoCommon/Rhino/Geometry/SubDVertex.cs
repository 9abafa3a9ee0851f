// Stand-in for a vertex of a subdivision object's control net (a linked list over the net's vertices).
namespace Rhino.Geometry
{
  public class SubDVertex
  {
    readonly SubD m_parent;
    readonly int m_index;
    internal SubDVertex(SubD parent, int index) { m_parent = parent; m_index = index; }
    public int Index => m_index;
    public uint Id => (uint)(m_index + 1);
    /// <summary>The limit surface is not evaluated here: the control net point.</summary>
    public Point3d SurfacePoint() { return ControlNetPoint; }
    public Point3d ControlNetPoint
    {
      get { return m_parent.m_net.Vertices.Point3dAt(m_index); }
      set { m_parent.m_net.Vertices.SetVertex(m_index, value); }
    }
    public SubDVertex Next => m_index + 1 < m_parent.m_net.Vertices.Count ? new SubDVertex(m_parent, m_index + 1) : null;
    public SubDVertex Previous => m_index > 0 ? new SubDVertex(m_parent, m_index - 1) : null;
    public int EdgeCount => m_parent.m_net.Vertices.GetConnectedVertices(m_index).Length;
    public int FaceCount => m_parent.m_net.Vertices.GetVertexFaces(m_index).Length;
    /// <summary>The i-th edge at the vertex (to its i-th connected vertex); null when there is none.</summary>
    public SubDEdge EdgeAt(int i)
    {
      var others = m_parent.m_net.Vertices.GetConnectedVertices(m_index);
      if (i < 0 || i >= others.Length) return null;
      var edges = m_parent.NetEdges();
      int k = edges.FindIndex(e => (e.From == m_index && e.To == others[i]) || (e.To == m_index && e.From == others[i]));
      return k < 0 ? null : new SubDEdge(m_parent, k);
    }
  }
}
