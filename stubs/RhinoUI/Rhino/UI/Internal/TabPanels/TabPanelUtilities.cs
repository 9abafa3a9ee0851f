// Stand-in for the host's tab panel helpers: the folder the toolbar and window layout customizations are kept in, and exception reports.
using System;
using System.IO;

namespace Rhino.UI.Internal.TabPanels
{
  public static class TabPanelUtilities
  {
    /// <summary>The current scheme's settings folder in the data folder, made when <paramref name="create"/>; null when it does not exist.</summary>
    public static string GetRoamingProfileFolder(bool create, bool allUsers)
    {
      var folder = allUsers
        ? Path.Combine(Rhino.ApplicationSettings.FileSettings.GetDataFolder(false), "settings", "Scheme__Default")
        : Rhino.ApplicationSettings.FileSettings.GetSchemeFolder();
      if (create)
        Directory.CreateDirectory(folder);
      return Directory.Exists(folder) ? folder : null;
    }

    /// <summary>Writes the exception to the debug log, and to the command line when <paramref name="showMessage"/>.</summary>
    public static void DumpException(Exception exception, bool showMessage = false)
    {
      if (exception == null)
        return;
      Rhino.Runtime.HostUtils.LogDebugEvent(exception.ToString());
      if (showMessage)
        RhinoApp.WriteLine(exception.Message);
    }
  }
}
