// Stand-in for the host's kinds of grips an object can carry.
namespace Rhino.DocObjects
{
  public enum ObjectGripsType
  {
    None = 0,
    Point = 1,
    Curve = 2,
    Surface = 3,
    Brep = 4,
    Mesh = 5,
    Custom = 6,
  }
}
