// Stand-in for the host's dock location of a control bar, as its UI files write it.
namespace Rhino.UI.Internal.TabPanels.IO
{
  public enum ControlBarDockLocation
  {
    none,
    left,
    top,
    right,
    bottom,
    floating,
  }
}
