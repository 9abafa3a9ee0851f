// Stand-in for the host's display properties dock panel (the host registers it itself): the display mode of the active viewport.
using System;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("7E4B2A91-3C5D-4F08-B6E2-9A1D8C3F5B27")]
  public class DisplayPropertiesPanel : Panel
  {
    static DisplayPropertiesPanel()
    {
      Panels.RegisterPanel(null, typeof(DisplayPropertiesPanel), "Display", (System.Drawing.Icon)null, PanelType.System);
    }
    public static Guid PanelId => typeof(DisplayPropertiesPanel).GUID;
    public DisplayPropertiesPanel()
    {
      Content = new Label { Text = RhinoDoc.ActiveDoc?.Views.ActiveView?.ActiveViewport.DisplayMode?.EnglishName ?? "" };
    }
  }
}
