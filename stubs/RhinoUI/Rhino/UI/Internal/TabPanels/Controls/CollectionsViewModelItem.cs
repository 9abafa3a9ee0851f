// Stand-in for one row of the host's containers list: a container and its shown name.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class CollectionsViewModelItem : ViewModel
  {
    internal CollectionsViewModelItem(TabPanelCollection collection) { Collection = collection; m_visible = collection.IsVisible; }
    bool m_visible;
    public TabPanelCollection Collection { get; }
    public string Text => Collection.Name;
    /// <summary>Whether the container is to be shown; applied by the view model.</summary>
    public bool Visible { get { return m_visible; } set { if (m_visible != value) { m_visible = value; RaisePropertyChanged(nameof(Visible)); } } }
  }
}
