// Stand-in for the host's zebra/isophote stripe drawing modes.
namespace Rhino.Display
{
  public enum IsoDrawMode
  {
    Stripes = 0, Directional = 1, CameraDirection = 2, AbsoluteUniform = 3, Distance = 4, Dot = 5, StaticDot = 6, Grid = 7, StaticGrid = 8,
    Point = 9, PointLight = 10, StaticPointLight = 11, Radial = 12, Cylindrical = 13, Slanted = 14, Slit = 15, Ray = 16, Laser = 17, FloodLine = 18,
    Stream = 19, Electrophoresis = 20, VertAxisCaustics = 21, VertSoapBubble = 22, Directional2 = 23, Directional2Camera = 24
  }
}
