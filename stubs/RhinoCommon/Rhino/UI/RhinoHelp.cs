// Stand-in for the host's help viewer: the page asked for is named on the command line.
namespace Rhino.UI
{
  public static class RhinoHelp
  {
    public static string LastShown { get; private set; }
    public static bool Show(string helpLink) { LastShown = helpLink; RhinoApp.WriteLine("Help: " + helpLink); return true; }
    public static bool Show(string helpLink, bool dockable) { return Show(helpLink); }
  }
}
