// Stand-in for the host's fillet distance at a parameter along a brep edge.
namespace Rhino.Geometry
{
  public struct BrepEdgeFilletDistance
  {
    public BrepEdgeFilletDistance(double edgeParameter, double filletDistance) { EdgeParameter = edgeParameter; FilletDistance = filletDistance; }
    public double EdgeParameter { get; set; }
    public double FilletDistance { get; set; }
  }
}
