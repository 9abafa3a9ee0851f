// Stand-in for a host container's state in one document's window.
namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelCollectionState
  {
    internal TabPanelCollectionState(bool isVisible, bool isDocked) { IsVisible = isVisible; IsDocked = isDocked; }
    public bool IsVisible { get; }
    public bool IsDocked { get; }
  }
}
