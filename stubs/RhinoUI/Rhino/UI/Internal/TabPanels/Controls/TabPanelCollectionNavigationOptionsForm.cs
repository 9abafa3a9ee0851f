// Stand-in for the host's navigation options of a tab panel collection: whether a right click on a tab opens its menu.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class TabPanelCollectionNavigationOptionsForm : Eto.Forms.Form
  {
    /// <summary>True when a right click on a panel tab shows the tab menu.</summary>
    public static bool ShowMenuOnRightClick { get; set; }
  }
}
