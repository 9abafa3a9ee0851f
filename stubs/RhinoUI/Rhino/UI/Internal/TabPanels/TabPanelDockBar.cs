// Stand-in for one of the host's dock bars: the command line bar, or the bar holding a container.
using System;

namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelDockBar
  {
    internal TabPanelDockBar(Guid id, bool isCommandDockBar, LegacyDockBarMacroArea location) { Id = id; IsCommandDockBar = isCommandDockBar; m_location = location; }
    readonly LegacyDockBarMacroArea m_location;
    public Guid Id { get; }
    public bool IsCommandDockBar { get; }
    /// <summary>True when the bar is shown in the document's window.</summary>
    public bool Visible(RhinoDoc doc) { return doc != null && TabPanelDockBars.IsDockBarVisible(Id); }
    public LegacyDockBarMacroArea DockLocation(RhinoDoc doc) { return m_location; }
  }
}
