// Stand-in for the host's mesh unwrapping methods (the stand-in unwrapper lays pieces flat the same way for each).
namespace Rhino.Geometry
{
  public enum MeshUnwrapMethod
  {
    AngleBased = 0,
    ConformalEnergyMinimization = 1,
  }
}
