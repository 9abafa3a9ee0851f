// Stand-in for the host's cursor kinds shown while a point is picked.
namespace Rhino.UI
{
  public enum CursorStyle
  {
    Default = 0,
    Cross = 1,
    Hand = 2
  }
}
