// Stand-in for the host's containers list: a row per container, with its visibility to apply.
using System.Collections.ObjectModel;
using System.Linq;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class CollectionsViewModel : ViewModel
  {
    public CollectionsViewModel() { Items = new ObservableCollection<CollectionsViewModelItem>(TabPanelCollections.All().Select(c => new CollectionsViewModelItem(c))); }
    public ObservableCollection<CollectionsViewModelItem> Items { get; }
    /// <summary>Shows or hides each container whose row changed; true when any did.</summary>
    public bool Apply(RhinoDoc doc)
    {
      bool changed = false;
      foreach (var item in Items.Where(i => i.Visible != i.Collection.IsVisible))
        changed |= TabPanelDockBars.Show(doc, item.Collection.DockBarId, item.Visible);
      if (changed)
        TabPanelDockBars.RecalculateRhinoLayout(doc);
      return changed;
    }
  }
}
