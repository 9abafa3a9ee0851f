// Stand-in for the host's tether to an edge of a brep.
namespace Rhino.UI.Tether
{
  public class BrepEdgeTether : Tether
  {
    public BrepEdgeTether(Geometry.BrepEdge edge) { Edge = edge; }
    public Geometry.BrepEdge Edge { get; }
  }
}
