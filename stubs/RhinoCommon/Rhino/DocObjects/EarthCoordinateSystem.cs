// Stand-in for the host's elevation reference systems.
namespace Rhino.DocObjects
{
  public enum EarthCoordinateSystem
  {
    GroundLevel = 0,
    MeanSeaLevel = 1,
    CenterOfEarth = 2,
    Undefined = 3
  }
}
