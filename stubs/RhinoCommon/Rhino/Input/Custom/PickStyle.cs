// Stand-in for the host's pick styles.
namespace Rhino.Input.Custom
{
  public enum PickStyle
  {
    None = 0,
    PointPick = 1,
    WindowPick = 2,
    CrossingPick = 3
  }
}
