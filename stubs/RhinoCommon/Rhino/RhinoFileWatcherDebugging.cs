// Stand-in for the host's file-watcher debugging: it writes the status of the host's file watchers to the command line.
namespace Rhino
{
  public static class RhinoFileWatcherDebugging
  {
    /// <summary>Writes the count of the host's file watchers; the stand-in host watches no files, so it lists none.</summary>
    public static void DumpStatus()
    {
      RhinoApp.WriteLine("File watchers: 0");
    }
  }
}
