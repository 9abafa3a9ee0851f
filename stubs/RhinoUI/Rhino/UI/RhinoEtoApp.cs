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
    public static Window MainWindowForOwner(object owner) { return MainWindow; }
    public static Window DocumentPropertiesWindowForPage(object page) { return MainWindow; }
  }
}
