// Stand-in for the host's shapes of viewport grips.
namespace Rhino.UI
{
  public enum GripUserInterfaceObjectShape { Circle = 0, Square = 1, Diamond = 2, Cross = 3, Sphere = 4, Cone = 5, Arrow = 6 }
}
