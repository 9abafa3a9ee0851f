// Stand-in for the host's registry of analysis display panels (panel id to panel factory).
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels
{
  public static class AnalysisDisplayPanels
  {
    static readonly Dictionary<Guid, Func<RhinoDoc, object>> s_factories = new Dictionary<Guid, Func<RhinoDoc, object>>();
    public static void Register(Guid panelId, Func<RhinoDoc, object> newPanelObject) { s_factories[panelId] = newPanelObject; }
    public static bool IsRegistered(Guid panelId) { return s_factories.ContainsKey(panelId); }
    /// <summary>A new panel for the document, made by the registered factory, or null.</summary>
    public static object NewPanel(Guid panelId, RhinoDoc doc) { return s_factories.TryGetValue(panelId, out var f) ? f(doc) : null; }
  }
}
