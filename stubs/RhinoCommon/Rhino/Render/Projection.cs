// Stand-in for the host's texture mapping projections.
namespace Rhino.Render
{
  public enum Projection
  {
    None = 0,
    ClosestPoint = 1,
    Ray = 2
  }
}
