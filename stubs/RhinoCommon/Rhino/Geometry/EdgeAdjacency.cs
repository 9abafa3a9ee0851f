// Stand-in for the host's edge adjacency kinds.
namespace Rhino.Geometry
{
  public enum EdgeAdjacency
  {
    None = 0,
    Naked = 1,
    Interior = 2,
    NonManifold = 3
  }
}
