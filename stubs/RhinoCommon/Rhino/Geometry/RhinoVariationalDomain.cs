// Stand-in for the host's choice of parameter domain for variational patches.
namespace Rhino.Geometry
{
  public enum RhinoVariationalDomain
  {
    Untrimmed = 0,
    Projected = 1,
    Molded = 2,
    MultiBlend = 3,
    UV = 4,
    InitialU = 5
  }
}
