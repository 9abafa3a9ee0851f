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
  }
}
