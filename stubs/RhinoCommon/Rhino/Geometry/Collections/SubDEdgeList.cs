// Stand-in for the edges of the host's subdivision object: the control net's edges.
namespace Rhino.Geometry.Collections
{
  public class SubDEdgeList
  {
    readonly SubD m_subd;
    internal SubDEdgeList(SubD subd) { m_subd = subd; }
    public int Count => m_subd.DuplicateEdgeCurves().Length;
  }
}
