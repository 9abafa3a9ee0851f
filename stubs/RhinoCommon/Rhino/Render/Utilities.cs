// Stand-in for the host's render utilities: finding a file the document names, and the result of a preview.
using System.IO;

namespace Rhino.Render
{
  public static class Utilities
  {
    public enum PreviewRenderResult { Invalid = 0, Success = 1, Fail = 2, Cancelled = 3 }

    /// <summary>
    /// The file where the document would load it from: the path as given, else the same name
    /// beside the document's file; empty when neither exists.
    /// </summary>
    public static string FindFile(RhinoDoc doc, string fullPathToFile)
    {
      if (string.IsNullOrEmpty(fullPathToFile)) return string.Empty;
      if (File.Exists(fullPathToFile)) return fullPathToFile;
      var folder = string.IsNullOrEmpty(doc?.Path) ? null : Path.GetDirectoryName(doc.Path);
      if (folder != null)
      {
        var beside = Path.Combine(folder, Path.GetFileName(fullPathToFile.Replace('\\', '/')));
        if (File.Exists(beside)) return beside;
      }
      return string.Empty;
    }
  }
}
