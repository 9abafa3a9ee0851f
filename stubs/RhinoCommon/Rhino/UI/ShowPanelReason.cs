// Stand-in for the host's reasons a panel is shown or hidden.
namespace Rhino.UI
{
  public enum ShowPanelReason
  {
    Show = 0,
    ShowOnDeactivate = 1,
    Hide = 2,
    HideOnDeactivate = 3,
    /// <summary>The panel was created and shown for the first time.</summary>
    Initialized = 4
  }
}
