// Stand-in for the host's dock bar manager of its tab panels: shows and hides registered panels.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels
{
  public static class TabPanelDockBars
  {
    static TabPanelDockBars()
    {
      // The host's own dock bar panels.
      Panels.RegisterPanel(null, typeof(Rhino.Ui.Internal.DockBars.DragStrengthPanel), "Drag Strength", (System.Drawing.Icon)null, PanelType.System);
    }

    /// <summary>True when the panel is open for the document.</summary>
    public static bool IsVisible(uint documentSerialNumber, Guid panelId)
    {
      return RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber) != null && Panels.IsPanelVisible(panelId);
    }

    /// <summary>Opens or closes the panel for the document (each panel's dock bar has the panel's id), or shows or hides
    /// the command line bar; false for an id that is no dock bar.</summary>
    public static bool Show(RhinoDoc doc, Guid panelId, bool show)
    {
      if (doc == null)
        return false;
      if (panelId == CommandDockBarId)
      {
        s_command_bar_hidden = !show;
        return true;
      }
      if (!Panels.IsPanelRegistered(panelId))
        return false;
      if (show)
        Panels.OpenPanel(panelId);
      else
        Panels.ClosePanel(panelId);
      return true;
    }
    public static bool Show(Guid dockBarId, bool show) { return Show(RhinoDoc.ActiveDoc, dockBarId, show); }

    /// <summary>The dock bar of the command line.</summary>
    public static readonly Guid CommandDockBarId = new Guid("1D3D1785-2332-428B-A838-B2FE39EC50F4");
    static bool s_command_bar_hidden;
    internal static bool IsDockBarVisible(Guid dockBarId) { return dockBarId == CommandDockBarId ? !s_command_bar_hidden : Panels.IsPanelVisible(dockBarId); }
    internal static IEnumerable<Guid> PanelDockBarIds() { return Panels.GetRegisteredPanelIds(); }

    /// <summary>Calls the action with each dock bar: the command line bar first, then one docked on the right per panel.</summary>
    public static void Enumerate(Action<Guid, TabPanelDockBar> action)
    {
      action(CommandDockBarId, new TabPanelDockBar(CommandDockBarId, true, LegacyDockBarMacroArea.Top));
      foreach (var id in PanelDockBarIds())
        action(id, new TabPanelDockBar(id, false, LegacyDockBarMacroArea.Right));
    }

    /// <summary>Lays the main window out again after dock bars changed: nothing is drawn here.</summary>
    public static void RecalculateRhinoLayout(RhinoDoc doc) { }
    public static void RecalculateRhinoLayout() { RecalculateRhinoLayout(RhinoDoc.ActiveDoc); }
  }
}
