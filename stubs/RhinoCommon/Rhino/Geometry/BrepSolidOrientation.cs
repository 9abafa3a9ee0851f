// Stand-in for the host's solid orientations.
namespace Rhino.Geometry
{
  public enum BrepSolidOrientation
  {
    None = 0,
    Outward = 1,
    Inward = -1,
    Unknown = 2
  }
}
