// Stand-in for the host's gradient kinds.
namespace Rhino.Display
{
  public enum GradientType
  {
    None = 0,
    Linear = 1,
    Radial = 2,
    LinearDisabled = 3,
    RadialDisabled = 4
  }
}
