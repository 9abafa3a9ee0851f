// Stand-in for the host's dock bar manager of its tab panels: shows and hides registered panels.
using System;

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

    /// <summary>Opens or closes the panel for the document; an unregistered id changes nothing.</summary>
    public static void Show(RhinoDoc doc, Guid panelId, bool show)
    {
      if (doc == null)
        return;
      if (show)
        Panels.OpenPanel(panelId);
      else
        Panels.ClosePanel(panelId);
    }
  }
}
