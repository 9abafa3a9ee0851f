// Stand-in for the host's file settings.
namespace Rhino.ApplicationSettings
{
  public static class FileSettings
  {
    /// <summary>Whether a saved file's earlier copy is kept as a backup (the stand-in writes no backups).</summary>
    public static bool CreateBackupFiles { get; set; } = true;
    public static bool CreateOtherBackupFiles { get; set; } = true;
    public static string BackupFileFolder { get; set; } = string.Empty;
    /// <summary>The folder file dialogs start in: the process's current folder.</summary>
    public static string WorkingFolder { get; set; } = System.IO.Directory.GetCurrentDirectory();
    /// <summary>The host's data folder (toolbar files in its "UI" folder), for the current user or all users; made when asked for.</summary>
    public static string GetDataFolder(bool currentUser)
    {
      var root = System.Environment.GetFolderPath(currentUser ? System.Environment.SpecialFolder.ApplicationData : System.Environment.SpecialFolder.CommonApplicationData);
      var folder = System.IO.Path.Combine(root, "Host", RhinoApp.ExeVersion + ".0");
      System.IO.Directory.CreateDirectory(folder);
      return folder;
    }
    /// <summary>The folder holding the host's data folders of every version (and their backups), for the current user or all users.</summary>
    public static string GetRootFolder(bool currentUser)
    {
      var root = System.Environment.GetFolderPath(currentUser ? System.Environment.SpecialFolder.ApplicationData : System.Environment.SpecialFolder.CommonApplicationData);
      var folder = System.IO.Path.Combine(root, "Host");
      System.IO.Directory.CreateDirectory(folder);
      return folder;
    }
    /// <summary>The folder of the current scheme's settings (the default scheme) in the data folder.</summary>
    public static string GetSchemeFolder()
    {
      return System.IO.Path.Combine(GetDataFolder(true), "settings", "Scheme__Default");
    }
    /// <summary>The full path of the file found by its name in the working folder or the data folder; null when it is in neither.</summary>
    public static string FindFile(string fileName)
    {
      if (string.IsNullOrEmpty(fileName)) return null;
      foreach (var folder in new[] { WorkingFolder, GetDataFolder(true) })
      {
        var path = System.IO.Path.Combine(folder, fileName);
        if (System.IO.File.Exists(path)) return System.IO.Path.GetFullPath(path);
      }
      return null;
    }
  }
}
