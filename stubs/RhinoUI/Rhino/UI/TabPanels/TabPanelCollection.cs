// Stand-in for the host's containers as its public toolbar API gives them: containers made from the toolbar groups of a
// toolbar file.
using System.Collections.Generic;
using System.Linq;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.TabPanels
{
  public class TabPanelCollection
  {
    /// <summary>A container per visible group of the file, a toolbar tab per toolbar of the group; the toolbars are
    /// recorded as shown for the document.</summary>
    public static IList<Internal.TabPanels.TabPanelCollection> CollectionsFromVisibleGroups(RhinoDoc doc, RuiFile file)
    {
      var list = new List<Internal.TabPanels.TabPanelCollection>();
      if (doc == null || file == null || !UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out var instance))
        return list;
      foreach (var group in file.Groups.Where(g => g.Visible))
      {
        var container = new Internal.TabPanels.TabPanelCollection(group.Id, group.Name.GetText());
        container.Items.Clear();
        foreach (var toolbar in group.ToolBars)
        {
          container.Items.Add(new TabPanelCollectionItem(toolbar.Id, toolbar.Name.GetText(), true));
          if (!instance.ShownToolBars.Exists(t => t.Id == toolbar.Id))
            instance.ShownToolBars.Add(new ToolBarController(file, toolbar));
        }
        instance.History.Add("Show group '" + group.Name.GetText() + "'");
        list.Add(container);
      }
      return list;
    }
  }
}
