// Stand-in for the host's file settings.
namespace Rhino.ApplicationSettings
{
  public static class FileSettings
  {
    /// <summary>The folder file dialogs start in: the process's current folder.</summary>
    public static string WorkingFolder { get; set; } = System.IO.Directory.GetCurrentDirectory();
  }
}
