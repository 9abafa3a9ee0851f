// Stand-in for the host's tutorials dock panel (the host registers it itself).
using System;
using System.Runtime.InteropServices;
using Eto.Forms;

namespace Rhino.UI.DialogPanels
{
  [Guid("A1B8E6C4-5F2D-4C0B-8E7A-3D9F6B2C1E54")]
  public class TutorialsPanel : Panel
  {
    static TutorialsPanel()
    {
      Panels.RegisterPanel(null, typeof(TutorialsPanel), "Tutorials", (System.Drawing.Icon)null, PanelType.System);
    }
    public static Guid Id => typeof(TutorialsPanel).GUID;
    public TutorialsPanel() { Content = new Label { Text = "Tutorials" }; }
  }
}
