// Stand-in for the host's Eto application access: one main window, created when first asked for.
using Eto.Forms;

namespace Rhino.UI
{
  public static class RhinoEtoApp
  {
    static Window s_main;
    public static Window MainWindow => s_main ?? (s_main = new Form { Title = "Host" });
    public static Window MainWindowForDocument(RhinoDoc doc) { return MainWindow; }
    public static Window MainWindowForDocument(uint documentSerialNumber) { return MainWindow; }
    /// <summary>The window that owns dialogs opened with no other owner.</summary>
    public static Window MainWindowForOwner => MainWindow;
    public static Window DocumentPropertiesWindowForPage(object page) { return MainWindow; }
  }
}
