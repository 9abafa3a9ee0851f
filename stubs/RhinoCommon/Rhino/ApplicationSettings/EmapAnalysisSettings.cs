// Stand-in for the host's environment map analysis settings: the image files offered, kept for the session.
using System.Collections.Generic;

namespace Rhino.ApplicationSettings
{
  public static class EmapAnalysisSettings
  {
    static string[] s_files = GetDefaultFileNames();
    public static string[] GetDefaultFileNames() { return new[] { "Emap1.jpg", "Emap2.jpg", "Emap3.jpg" }; }
    public static string[] GetFileNames() { return (string[])s_files.Clone(); }
    public static void SetFileNames(IEnumerable<string> fileNames) { s_files = new List<string>(fileNames).ToArray(); }
    public static string FileName { get; set; } = "Emap1.jpg";
    public static bool BlendWithObjectColor { get; set; }
    public static bool ShowIsoparams { get; set; }
  }
}
