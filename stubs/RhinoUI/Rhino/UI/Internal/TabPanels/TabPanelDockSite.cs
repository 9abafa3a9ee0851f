// Stand-in for one of the host's dock sites: the sidebar along one side of the main window (not drawn here).
namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelDockSite
  {
    internal TabPanelDockSite(IO.ControlBarDockLocation location) { Location = location; }
    public IO.ControlBarDockLocation Location { get; }
    /// <summary>True when the sidebar hides itself until the pointer reaches its side.</summary>
    public bool AutoHide { get; set; }
    /// <summary>The sidebar's control, holding its toolbars and panels.</summary>
    public Eto.Forms.StackLayout Control { get; } = new Eto.Forms.StackLayout();
  }
}
