// Stand-in for the host's markups dock panel (the host registers it itself; it lists nothing here).
using System;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("5C1E7B3A-9D24-4F6E-A8B1-0E3C7D9F2A61")]
  public class MarkupsPanel : Panel
  {
    static MarkupsPanel()
    {
      Panels.RegisterPanel(null, typeof(MarkupsPanel), "Markups", (System.Drawing.Icon)null, PanelType.System);
    }
    public static Guid Id => typeof(MarkupsPanel).GUID;
    public MarkupsPanel() { Content = new Label { Text = "Markups" }; }
  }
}
