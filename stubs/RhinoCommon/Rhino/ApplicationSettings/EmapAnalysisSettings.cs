// Stand-in for the host's environment map analysis settings: the image files offered (the one set in use joins them), kept for the session.
using System.Collections.Generic;

namespace Rhino.ApplicationSettings
{
  public static class EmapAnalysisSettings
  {
    static string[] s_files = GetDefaultFileNames();
    public static string[] GetDefaultFileNames() { return new[] { "Emap1.jpg", "Emap2.jpg", "Emap3.jpg" }; }
    public static string[] GetFileNames() { return (string[])s_files.Clone(); }
    public static void SetFileNames(IEnumerable<string> fileNames) { s_files = new List<string>(fileNames).ToArray(); }
    static string s_file = "Emap1.jpg";
    /// <summary>The image file in use; one not offered yet joins the files offered.</summary>
    public static string FileName { get { return s_file; } set { s_file = value; if (System.Array.IndexOf(s_files, value) < 0) SetFileNames(new List<string>(s_files) { value }); } }
    public static bool BlendWithObjectColor { get; set; }
    public static bool ShowIsoparams { get; set; }
  }
}
