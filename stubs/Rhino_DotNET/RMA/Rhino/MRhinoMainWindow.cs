// Stand-in for the older host API's main window: the stand-in host shows none (no handle).
namespace RMA.Rhino
{
  public sealed class MRhinoMainWindow : System.Windows.Forms.IWin32Window
  {
    internal static readonly MRhinoMainWindow Instance = new MRhinoMainWindow();
    MRhinoMainWindow() { }
    public System.IntPtr Handle => System.IntPtr.Zero;
  }
}
