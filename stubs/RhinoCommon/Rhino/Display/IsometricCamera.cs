// Stand-in for the host's isometric camera directions: the camera looks from the first corner of the compass to the second.
namespace Rhino.Display
{
  public enum IsometricCamera
  {
    None = 0,
    SWNE = 1,
    SENW = 2,
    NESW = 3,
    NWSE = 4
  }
}
