// Stand-in for the host's texture mapping projections.
namespace Rhino.Render
{
  public enum Projection
  {
    None = 0,
    Closestpoint = 1,
    Ray = 2
  }
}
