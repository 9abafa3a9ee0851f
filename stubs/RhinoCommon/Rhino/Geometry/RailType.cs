// Stand-in for the host's edge fillet rail type enumeration.
namespace Rhino.Geometry
{
  public enum RailType
  {
    DistanceFromEdge = 0,
    RollingBall = 1,
    DistanceBetweenRails = 2,
  }
}
