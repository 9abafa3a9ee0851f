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

    static readonly List<System.WeakReference<TabPanelDockSites>> s_all = new List<System.WeakReference<TabPanelDockSites>>();

    /// <summary>The dock sites of the document's window; null without a document.</summary>
    public static TabPanelDockSites FromDocument(RhinoDoc doc)
    {
      return doc == null ? null : s_sites.GetValue(doc, d => { var sites = new TabPanelDockSites(); lock (s_all) s_all.Add(new System.WeakReference<TabPanelDockSites>(sites)); return sites; });
    }

    /// <summary>The dock sites of every window made so far.</summary>
    public static TabPanelDockSites[] GetDockSites()
    {
      var list = new List<TabPanelDockSites>();
      lock (s_all)
      {
        s_all.RemoveAll(w => !w.TryGetTarget(out _));
        foreach (var w in s_all) if (w.TryGetTarget(out var sites)) list.Add(sites);
      }
      return list.ToArray();
    }

    public TabPanelDockSite Left => m_sites[IO.ControlBarDockLocation.left];
    public TabPanelDockSite Top => m_sites[IO.ControlBarDockLocation.top];
    public TabPanelDockSite Right => m_sites[IO.ControlBarDockLocation.right];
    public TabPanelDockSite Bottom => m_sites[IO.ControlBarDockLocation.bottom];
    /// <summary>The window's status bar, with its toolbar items.</summary>
    public Eto.Forms.StackLayout StatusBar { get; } = new Eto.Forms.StackLayout();

    /// <summary>The sidebar on the side, or null for a location that is no side.</summary>
    public TabPanelDockSite FromControlBarDockLocation(IO.ControlBarDockLocation location)
    {
      return m_sites.TryGetValue(location, out var site) ? site : null;
    }
  }
}
