// Stand-in for the host's list of containers: one per registered panel, looked up by dock bar id,
// session id or name.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.UI.Internal.TabPanels
{
  public static class TabPanelCollections
  {
    static readonly Dictionary<Guid, TabPanelCollection> s_by_dock_bar = new Dictionary<Guid, TabPanelCollection>();

    /// <summary>The containers, in the order their panels were registered.</summary>
    internal static IList<TabPanelCollection> All()
    {
      var list = new List<TabPanelCollection>();
      foreach (var id in TabPanelDockBars.PanelDockBarIds())
      {
        if (!s_by_dock_bar.TryGetValue(id, out var c))
          s_by_dock_bar[id] = c = new TabPanelCollection(id, Panels.GetCaption(id));
        list.Add(c);
      }
      return list;
    }

    /// <summary>Name and session id of each container.</summary>
    public static IEnumerable<Tuple<string, Guid>> GetListOfCollections() { return All().Select(c => Tuple.Create(c.Name, c.RuntimeId)).ToList(); }
    public static TabPanelCollection FromRuntimeId(Guid runtimeId) { return All().FirstOrDefault(c => c.RuntimeId == runtimeId); }
    public static TabPanelCollection FromDockBarId(Guid dockBarId) { return dockBarId == Guid.Empty ? null : All().FirstOrDefault(c => c.DockBarId == dockBarId); }
    /// <summary>The container of the name, compared without case; null when none has it.</summary>
    public static TabPanelCollection FromName(string name) { return string.IsNullOrEmpty(name) ? null : All().FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)); }
  }
}
