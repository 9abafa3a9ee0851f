// Stand-in for the host's kink splitting of a curve rebuild (in the order the Rebuild dialog lists them).
namespace Rhino.Geometry
{
  public enum RebuildCurveKinkSplitting
  {
    None = 0,
    G1 = 1,
    G2Large = 2,
    G2Medium = 3,
    G2Small = 4
  }
}
