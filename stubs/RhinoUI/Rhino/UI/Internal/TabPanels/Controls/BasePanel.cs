// Stand-in for the host's base of the tab panels' content panels.
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class BasePanel : Panel
  {
    /// <summary>A panel; whether its content scrolls is kept.</summary>
    public BasePanel(bool scrollable) { Scrollable = scrollable; }
    public bool Scrollable { get; }
  }
}
