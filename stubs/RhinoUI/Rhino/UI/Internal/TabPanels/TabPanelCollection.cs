// Stand-in for a host container: a set of tabs (panels) held by one dock bar. Here each registered
// panel sits in a container of its own, docked, whose dock bar has the panel's id.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelCollection
  {
    internal TabPanelCollection(Guid dockBarId, string name)
    {
      DockBarId = dockBarId;
      Name = name;
      RuntimeId = Guid.NewGuid();
      Items = new List<TabPanelCollectionItem> { new TabPanelCollectionItem(dockBarId, name, false) };
    }
    public string Name { get; }
    public Guid DockBarId { get; }
    /// <summary>The container's id for this session.</summary>
    public Guid RuntimeId { get; }
    public IList<TabPanelCollectionItem> Items { get; }
    /// <summary>Shown in the active document's window.</summary>
    public bool IsVisible => TabPanelDockBars.IsDockBarVisible(DockBarId);
    public TabPanelCollectionState State(RhinoDoc doc) { return new TabPanelCollectionState(doc != null && IsVisible, true); }
  }
}
