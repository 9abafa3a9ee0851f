// Stand-in for the host's point and face relations.
namespace Rhino.Geometry
{
  public enum PointFaceRelation
  {
    Exterior = 0,
    Interior = 1,
    Boundary = 2
  }
}
