// Stand-in for the host's dock sites of a document's main window: one sidebar per side.
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelDockSites
  {
    static readonly ConditionalWeakTable<RhinoDoc, TabPanelDockSites> s_sites = new ConditionalWeakTable<RhinoDoc, TabPanelDockSites>();
    readonly Dictionary<IO.ControlBarDockLocation, TabPanelDockSite> m_sites = new Dictionary<IO.ControlBarDockLocation, TabPanelDockSite>();

    TabPanelDockSites()
    {
      foreach (var location in new[] { IO.ControlBarDockLocation.left, IO.ControlBarDockLocation.top, IO.ControlBarDockLocation.right, IO.ControlBarDockLocation.bottom })
        m_sites[location] = new TabPanelDockSite(location);
    }

    /// <summary>The dock sites of the document's window; null without a document.</summary>
    public static TabPanelDockSites FromDocument(RhinoDoc doc) { return doc == null ? null : s_sites.GetValue(doc, d => new TabPanelDockSites()); }

    /// <summary>The sidebar on the side, or null for a location that is no side.</summary>
    public TabPanelDockSite FromControlBarDockLocation(IO.ControlBarDockLocation location)
    {
      return m_sites.TryGetValue(location, out var site) ? site : null;
    }
  }
}
