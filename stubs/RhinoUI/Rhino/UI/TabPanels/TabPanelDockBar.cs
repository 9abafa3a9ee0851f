// Stand-in for the host's public dock bar calls: the dock bars of floating containers, each a window of its own.
using System;
using System.Collections.Generic;
using Eto.Forms;

namespace Rhino.UI.TabPanels
{
  public static class TabPanelDockBar
  {
    static readonly Dictionary<Guid, Form> s_floating = new Dictionary<Guid, Form>();

    /// <summary>Records the window of a floating container under its dock bar id until the window closes.</summary>
    internal static void Add(Guid dockBarId, Form window)
    {
      s_floating[dockBarId] = window;
      Panels.FloatingDockBars.Add(dockBarId);
      window.Closed += (sender, e) =>
      {
        s_floating.Remove(dockBarId);
        Panels.FloatingDockBars.Remove(dockBarId);
      };
    }

    /// <summary>Shows the dock bar's window again and brings it to the front; false for an id that is no dock bar in use.</summary>
    public static bool Show(Guid dockBarId)
    {
      if (!s_floating.TryGetValue(dockBarId, out var window))
        return false;
      window.Show();
      window.BringToFront();
      return true;
    }
  }
}
