// Stand-in for the host's side of a window a tab strip docks on.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public enum ControlBarDockLocation
  {
    None,
    Left,
    Top,
    Right,
    Bottom,
    Floating,
  }
}
