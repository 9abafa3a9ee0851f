// Stand-in for the host's end matching of a curve rebuild.
namespace Rhino.Geometry
{
  public enum RebuildCurveTangentMatching
  {
    None = 0,
    PositionAndTangent = 1
  }
}
