// Stand-in for the older host API's application object: the command line is the console.
namespace RMA.Rhino
{
  public class MRhinoApp
  {
    internal static readonly MRhinoApp Instance = new MRhinoApp();

    public void Print(string message) { global::Rhino.RhinoApp.Write(message); }
    public int SdkServiceRelease() { return 0; }
    /// <summary>The main window: the stand-in host has none, so null (a window without a handle cannot own windows under Mono).</summary>
    public MRhinoMainWindow MainWnd() { return null; }
    public MRhinoDoc ActiveDoc() { return new MRhinoDoc(global::Rhino.RhinoDoc.ActiveDoc); }
    /// <summary>Lets the windows handle their pending messages, then waits the given milliseconds.</summary>
    public void Wait(int milliseconds) { System.Windows.Forms.Application.DoEvents(); System.Threading.Thread.Sleep(milliseconds); }
  }
}
