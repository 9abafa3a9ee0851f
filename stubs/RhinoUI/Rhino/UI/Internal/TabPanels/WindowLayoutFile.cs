// Stand-in for the host's window layout file (containers.xml in the scheme's settings folder): the main window's arrangement as of the last write.
using System.IO;

namespace Rhino.UI.Internal.TabPanels
{
  public static class WindowLayoutFile
  {
    /// <summary>The full path of the file; its folder is made when <paramref name="create"/>.</summary>
    public static string GetFileName(bool create)
    {
      var folder = Rhino.ApplicationSettings.FileSettings.GetSchemeFolder();
      if (create)
        Directory.CreateDirectory(folder);
      return Path.Combine(folder, "containers.xml");
    }

    /// <summary>Writes the main window's arrangement now to the file.</summary>
    public static bool WriteFile(RhinoDoc doc)
    {
      File.WriteAllText(GetFileName(true), WindowLayouts.CurrentContent);
      return true;
    }
  }
}
