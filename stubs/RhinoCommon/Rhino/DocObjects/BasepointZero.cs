// Stand-in for the host's elevation zero kinds.
namespace Rhino.DocObjects
{
  public enum BasepointZero
  {
    GroundLevel = 0,
    MeanSeaLevel = 1,
    CenterOfEarth = 2
  }
}
