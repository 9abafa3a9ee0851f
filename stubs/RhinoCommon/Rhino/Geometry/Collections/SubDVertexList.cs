// Stand-in for the vertices of the host's subdivision object: the control net's vertices.
namespace Rhino.Geometry.Collections
{
  public class SubDVertexList
  {
    readonly SubD m_subd;
    internal SubDVertexList(SubD subd) { m_subd = subd; }
    public int Count => m_subd.m_net?.Vertices.Count ?? 0;
    public SubDVertex First => Count > 0 ? new SubDVertex(m_subd, 0) : null;
    public SubDVertex Find(int id) { return id >= 1 && id <= Count ? new SubDVertex(m_subd, id - 1) : null; }
  }
}
