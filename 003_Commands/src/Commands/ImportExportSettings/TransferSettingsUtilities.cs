/*
 * Manages the application's settings data folder and its sibling folders under the root folder. It
 * recognises backup folders and version-numbered folders, copies and deletes folder trees, makes
 * timestamped backups and trims old ones, and restores a backup. It also extracts a zipped
 * settings archive into the data folder and then rewrites file paths inside workspace XML.
 * Failures are collected as CopyError values, and each Try method returns true only when every
 * collected error is Unimportant. Extraction reads license data from a backup folder, so that
 * backup should exist before extraction runs.
 */
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Runtime;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.IO.Compression;

namespace Commands.Commands.ImportExportSettings
{
  internal static class TransferSettingsUtilities
  {
    /// <summary>
    /// The positional parameters are re-exposed as settable properties, so callers can change a
    /// message or severity after construction. Severity defaults to Important.
    /// </summary>
    public record struct CopyError(string Message, CopyErrorSeverity Severity = CopyErrorSeverity.Important)
    {
      public string Message { get; set; } = Message;
      public CopyErrorSeverity Severity { get; set; } = Severity;
    }

    /// <summary>
    /// GetError and TryDeleteDirectory mark only .log files as Unimportant; every other failure is
    /// Important and makes the calling Try method return false.
    /// </summary>
    public enum CopyErrorSeverity
    {
      Unimportant,  // Although might still need to warn user
      Important,
    }

    /// <summary>
    /// File-name suffixes that CloneDirectories skips. They are matched with a case-sensitive
    /// EndsWith on the destination path.
    /// </summary>
    private static HashSet<string> Ignores { get; } = new HashSet<string>() { ".DS_Store"};

    /// <summary>
    /// The number of newest backups that EnsureMaximumBackupDirectoryCount keeps.
    /// </summary>
    private const int MAXIMUM_BACKUP_COUNT = 4;
    public const string RhinoSettingFileExtension = ".rhsettings";

    /// <summary>
    /// Returns true when the folder exists and its last path segment contains "_backup_". Any
    /// exception is logged and gives false.
    /// </summary>
    public static bool IsBackUpDirectory(string directory)
    {
      try
      {
        if (string.IsNullOrEmpty(directory))
          return false;

        if (!Directory.Exists(directory))
          return false;

        DirectoryInfo info = new(directory);
        return info.Name.Contains("_backup_");
      }
      catch(Exception ex) { return FailWithDebugMessage(ex.Message); }
    }

    /// <summary>
    /// The folder name must parse as a Version: "8.0" passes, but a bare "8" fails because
    /// Version.TryParse needs at least major and minor parts. The 1.0 default is only what a caller
    /// sees when the method returns before parsing.
    /// </summary>
    public static bool IsVersionDirectory(string directory, out Version version)
    {
      version = new Version(1, 0);
      try
      {
        if (string.IsNullOrEmpty(directory))
          return false;

        if (!Directory.Exists(directory))
          return false;

        DirectoryInfo info = new(directory);
        if(!Version.TryParse(info.Name, out version))
          return false;
        
        return true;
      }
      catch (Exception ex) { return FailWithDebugMessage(ex.Message); }
    }

    /// <summary>
    /// A folder counts as valid when some subfolder other than "License Manager" holds an .xml or
    /// .rui file at any depth. Files sitting directly in the folder are not counted, and an empty
    /// folder gives false.
    /// </summary>
    public static bool IsValidSettingsDirectory(string directory)
    {
      try
      {
        if (string.IsNullOrEmpty(directory))
          return false;

        if (!Directory.Exists(directory))
          return false;

        foreach (var dir in Directory.EnumerateDirectories(directory))
        {
          if (string.Equals(Path.GetFileName(dir), "License Manager", StringComparison.OrdinalIgnoreCase))
            continue;

          // 1. Check *.xml
          bool hasXml = Directory.EnumerateFiles(dir, "*.xml", SearchOption.AllDirectories).Any();
          if (hasXml)
            return true;

          // 2. Check *.rui
          bool hasRui = Directory.EnumerateFiles(dir, "*.rui", SearchOption.AllDirectories).Any();
          if (hasRui)
            return true;
        }
      }
      catch (Exception ex) { return FailWithDebugMessage(ex.Message); }
      return false;
    }


    /// <summary>
    /// Collects children of the root folder that are both backups and valid settings folders.
    /// Backups that share a name prefix differ only in a zero-padded timestamp, so string order
    /// follows creation time, and descending order puts the newest first.
    /// </summary>
    public static List<string> GetBackUpDirectories(bool descending = false)
    {
      List<string> backUp = new List<string>();
      foreach(string dir in Directory.EnumerateDirectories(FileSettings.GetRootFolder(true)))
      {
        if (IsBackUpDirectory(dir) && IsValidSettingsDirectory(dir))
          backUp.Add(dir);
      }

      return descending ?  backUp.OrderByDescending((d) => d).ToList() : backUp.OrderBy(i => i).ToList();
    }

    /// <summary>
    /// Reads the timestamp after the first "_backup_" by fixed offsets: year at 0–3, month at 5–6,
    /// day at 8–9, hour at 11–12 and minute at 14–15. Each step skips one separator character.
    /// Seconds are dropped and set to 0, and the result is tagged Utc. A short or non-numeric
    /// suffix throws, which is logged and gives false.
    /// </summary>
    public static bool TryGetBackUpDirectoryDate(string path, out DateTime date)
    {
      date = DateTime.UtcNow;
      try
      {
        string key = "_backup_";
        int index = path.IndexOf(key);
        if (index < 0)
          return false; // Key ("_backup_") not found in the path.

        index += key.Length;
        string timestamp = path.Substring(index);
        // Example timestamp format: "9999-99-99-99-99-99"

        index = 0;
        
        int yearN = int.Parse(timestamp.Substring(index, 4));
        index += 5;

        int monthN = int.Parse(timestamp.Substring(index, 2));
        index += 3;

        int dayN = int.Parse(timestamp.Substring(index, 2));
        index += 3;

        int hourN = int.Parse(timestamp.Substring(index, 2));
        index += 3;

        int minuteN = int.Parse(timestamp.Substring(index, 2));

        date = new DateTime(yearN, monthN, dayN, hourN, minuteN, second: 0, DateTimeKind.Utc);
        return true;
      }
      catch (Exception ex) { return FailWithDebugMessage(ex.Message); }
    }

    /// <summary>
    /// Returns the valid version folders whose Major is not in ignore. For example, passing 8 skips
    /// a folder named "8.0" but keeps "7.0". Calling it with no arguments keeps all of them.
    /// </summary>
    public static List<string> GetVersionDirectories(params int[] ignore)
    {
      List<string> versions = new List<string>();

      string dataFolder = FileSettings.GetRootFolder(true);
      var ignoreSet = ignore.ToHashSet();

      foreach (var dir in Directory.EnumerateDirectories(dataFolder))
      {
        if(IsVersionDirectory(dir, out Version version) && IsValidSettingsDirectory(dir))
        {
          if (ignoreSet.Contains(version.Major))
            continue;

          versions.Add(dir);
        }

      }

      return versions;
    }

    /// <summary>
    /// Returns the first valid folder whose Major matches, in enumeration order. When nothing
    /// matches, it returns an empty string and false.
    /// </summary>
    public static bool TryGetDirectoryForVersion(int version, out string directory)
    {
      foreach (var dir in Directory.EnumerateDirectories(FileSettings.GetRootFolder(true)))
      {
        if (IsVersionDirectory(dir, out Version vResult) && IsValidSettingsDirectory(dir))
        {
          if (vResult.Major == version)
          {
            directory = dir;
            return true;
          }
        }

      }
      directory = string.Empty;
      return false;
    }

    /// <summary>
    /// Recursively copies a tree and returns the errors instead of throwing. A missing source gives
    /// an empty list. A failure on one file does not stop the loop, but an exception while
    /// enumerating abandons the rest of that folder.
    /// </summary>
    public static List<CopyError> CloneDirectories(string source, string destination)
    {
      List<CopyError> errors = new();

      try
      {
        if (!Directory.Exists(source))
          return errors;

        Directory.CreateDirectory(destination);

        foreach (var dir in Directory.EnumerateDirectories(source))
        {
          // String Replace swaps every occurrence of the source text in the path, not only the
          // leading one.
          string dirDest = dir.Replace(source, destination);
          errors.AddRange(CloneDirectories(dir, dirDest));
        }

        foreach (var file in Directory.EnumerateFiles(source))
        {
          string newFile = file.Replace(source, destination);

          bool ignore = false;
          // The loop stops at the first ignored suffix that matches.
          foreach(string ignoredFile in Ignores)
          {
            ignore = newFile.EndsWith(ignoredFile);
            if (ignore)
              break;
          }

          if (ignore)
            continue;

          try
          {
            if (!ForceCopy(file, newFile, out CopyError error))
            {
              errors.Add(error);
            }
          }
          catch (Exception ex)
          {
            errors.Add(GetError(ex.Message, newFile));
          }
        }
      }
      catch(Exception ex)
      {
        errors.Add(new CopyError(ex.Message));
      }
      return errors;
    }

    /// <summary>
    /// Path.GetExtension keeps the dot, so "a.LOG" yields ".LOG". That matches case-insensitively
    /// and becomes Unimportant.
    /// </summary>
    private static CopyError GetError(string msg, string newFile)
    {
      CopyErrorSeverity severity = CopyErrorSeverity.Important;
      if (Path.GetExtension(newFile).EndsWith(".log", StringComparison.OrdinalIgnoreCase))
        severity = CopyErrorSeverity.Unimportant;

      return new CopyError(msg, severity);
    }

    /// <summary>
    /// Copies one file with overwrite. If the copy fails, it tries to clear the destination and
    /// then copies once more. A failed .txt or .log destination is reported as success without
    /// being copied. These suffix checks are case-sensitive.
    /// </summary>
    public static bool ForceCopy(string file, string newFile, out CopyError error)
    {
      // Set up front so that every false return without its own message still carries a message
      // naming the destination and the right severity.
      error = GetError($"Could not Copy file {newFile}", newFile);

      try
      {
        File.Copy(file, newFile, true);
      }
      catch
      {
        if (newFile.EndsWith(".txt") || newFile.EndsWith(".log"))
          return true;

        // Up to four delete attempts. File.Delete does not throw for a missing file, so after a
        // successful delete the later passes do nothing, and control reaches the final copy.
        for (int retry = 0; retry <= 3; ++retry)
        {
          try
          {
            File.Delete(newFile);
            // A delete that reports no error but leaves the file behind counts as failure.
            if (File.Exists(newFile))
              return false;
          }
          catch (IOException)
          {
            try
            {
              FileAttributes attributes = File.GetAttributes(newFile);
              if ((attributes & FileAttributes.ReadOnly) != 0)
              {
                File.SetAttributes(newFile, attributes & ~FileAttributes.ReadOnly);
              }

              // After the read-only flag is cleared, both the assignment and the break leave the
              // loop, so the final copy below runs.
              retry = int.MaxValue;
              break;
            }
            catch (Exception e)
            {
              error = GetError($"Failed to clear read‑only flag: {e.Message}", newFile);
              return false;
            }
          }
          catch (UnauthorizedAccessException ex)
          {
            error = GetError($"Access denied: {ex.Message}", newFile);
            return false;
          }
          catch(Exception ex)
          {
            error = GetError($"Unexpected error deleting file: {ex.Message}", newFile);
            return false;
          }
        }
      }

      // Success is judged by the destination existing after the copy, not just by the absence of
      // an exception.
      try
      {
        File.Copy(file, newFile, true);
        return File.Exists(newFile);
      }
      catch (Exception e2)
      {
        error = GetError(e2.Message, newFile);
      }
      return false;
    }

    /// <summary>
    /// An empty error list, including the one for a missing source, counts as success.
    /// </summary>
    public static bool TryCopyDirectory(string source, string destination, out List<CopyError> errors)
    {
      errors = new List<CopyError>();
      try
      {
        try
        {
          errors.AddRange(CloneDirectories(source, destination));
        }
        catch (Exception ex)
        {
          errors.Add(new CopyError(ex.Message, CopyErrorSeverity.Important));
          return false;
        }
      }
      catch (Exception ex)
      {
        errors.Add(new CopyError(ex.Message, CopyErrorSeverity.Important));
      }
      return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
    }

    /// <summary>
    /// The backup path is the root folder plus the data folder's name plus the restore-point
    /// suffix. For a data folder named "8.0", that gives "8.0_backup_…" beside it. Nothing is
    /// created on disk here.
    /// </summary>
    public static bool TryGetBackupDirectory(out string backupDirectory)
    {
      try
      {
        _ = DateTime.Now;
        string installFolder = FileSettings.GetRootFolder(true);
        
        string name = new DirectoryInfo(CleanedDataDirectory).Name;
        name += CreateRestorePointName();
        
        backupDirectory = Path.Combine(installFolder, name);
        return true;
      }
      catch
      {
        backupDirectory = string.Empty;
        return false;
      }
    }

    /// <summary>
    /// Uses local time, zero-padded in the order that TryGetBackUpDirectoryDate reads. Because the
    /// name has one-second resolution, two backups in the same second get the same name.
    /// </summary>
    public static string CreateRestorePointName()
    {
      DateTime date = DateTime.Now;
      string name = string.Format("_backup_{0:d4}-{1:d2}-{2:d2}-{3:d2}-{4:d2}-{5:d2}",
                              date.Year,
                              date.Month,
                              date.Day,
                              date.Hour,
                              date.Minute,
                              date.Second);

      return name;
    }

    /// <summary>
    /// Walks the backups newest first and deletes from index MAXIMUM_BACKUP_COUNT onward. For
    /// example, with six backups, indexes 4 and 5 are removed. Failed deletions are ignored, and
    /// the method returns true in every case.
    /// </summary>
    public static bool EnsureMaximumBackupDirectoryCount()
    {
      List<string> backUps = GetBackUpDirectories(descending: true);
      for (int i = MAXIMUM_BACKUP_COUNT; i < backUps.Count; ++i)
        TryDeleteDirectory(backUps[i], out var _);

      return true;
    }
    /// <summary>
    /// Removes one trailing separator so the value works as a plain folder path for
    /// DirectoryInfo.Name and for path combining.
    /// </summary>
    public static string CleanedDataDirectory
    {
      get
      {
        string directory = FileSettings.GetDataFolder(true);
        if (directory.EndsWith(Path.DirectorySeparatorChar.ToString()))
          directory = directory.Substring(0, directory.Length - 1);

        return directory;
      }
    }

    /// <summary>
    /// The backup path is returned even when copying fails, so callers can still inspect or remove
    /// a partial backup.
    /// </summary>
    public static bool TryCreateBackUp(out string backUpDirectory, out List<CopyError> errors)
    {
      errors = new List<CopyError>();

      if (TryGetBackupDirectory(out backUpDirectory))
      {
        errors.AddRange(CloneDirectories(CleanedDataDirectory, backUpDirectory));
      }
      else
      {
        errors.Add(new CopyError("Could not get BackUpDirectory", CopyErrorSeverity.Important));
      }
      return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
    }

    /// <summary>
    /// A missing folder counts as success. If the recursive delete throws, the fallback deletes
    /// what it can, child folders first and then files. The emptied folder itself is not deleted
    /// again.
    /// </summary>
    public static bool TryDeleteDirectory(string directory, out List<CopyError> errors)
    {
      errors = new List<CopyError>();
      try
      {
        if (!Directory.Exists(directory))
          return true;

        try
        {
          Directory.Delete(directory, recursive: true);
          return true;
        }
        catch
        {
          foreach (string dir in Directory.EnumerateDirectories(directory))
          {
            // Child errors are kept only when the child reports failure, so a child with only
            // Unimportant errors adds nothing here.
            if(!TryDeleteDirectory(dir, out var retErrors))
            {
              errors.AddRange(retErrors);
            }
          }

          foreach (string file in Directory.EnumerateFiles(directory))
          {
            try
            {
              File.Delete(file);
            }
            catch(Exception ex)
            {
              var severity = CopyErrorSeverity.Important;
              if(file.EndsWith(".log", StringComparison.OrdinalIgnoreCase))
                severity = CopyErrorSeverity.Unimportant;

              errors.Add(new CopyError(ex.Message, severity));
            }
          }
        }
      }
      catch(Exception ex)
      {
        errors.Add(new CopyError(ex.Message, CopyErrorSeverity.Important));
      }
      return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
    }

    /// <summary>
    /// Copies the backup over the data folder with overwrite. Files that exist only in the data
    /// folder are left in place.
    /// </summary>
    public static bool TryPerformRollback(string backUp, out List<CopyError> errors)
    {
      return TryCopyDirectory(backUp, FileSettings.GetDataFolder(true), out errors);
    }

    public static bool TryExtractRhsFileToDataDirectory(string rhsFilePath, string backUpDirectory, out List<CopyError> errors)
    {
      return TryExtractRhsFileTo(CleanedDataDirectory, rhsFilePath, backUpDirectory, out errors);
    }

    /// <summary>
    /// Runs in this order: empty the target, extract the archive, copy license data from the
    /// backup, then rewrite paths. The target is emptied first because ExtractToDirectory without
    /// overwrite throws when a file already exists. The license data always goes into the data
    /// folder, whatever directory is passed.
    /// </summary>
    public static bool TryExtractRhsFileTo(string directory, string rhsFilePath, string backUpDirectory, out List<CopyError> errors)
    {
      errors = new List<CopyError>();
      try
      {
        TryDeleteDirectory(directory, out errors);
        using (ZipArchive archive = ZipFile.Open(rhsFilePath, ZipArchiveMode.Read))
        {
          archive.ExtractToDirectory(directory);

          if (!string.IsNullOrEmpty(backUpDirectory))
            CopyAcrossPreviousLicenseInfo(backUpDirectory);

          // The path rewrite takes the target folder's name as the "from" name. When the target is
          // the data folder itself, "from" equals "to".
          if (!TryReplaceWorkspaceRelativePaths(directory, out errors))
            return false;
        }
      }
      catch (Exception ex)
      {
        errors.Add(new CopyError(ex.Message, CopyErrorSeverity.Important));
      }
      return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
    }

    /// <summary>
    /// Returns false with no errors when settings write-out is prevented. Otherwise it writes the
    /// window layout and then serializes every cached RUI file. Each failure is recorded with the
    /// file's name as its message.
    /// </summary>
    public static bool TrySaveUIThings(RhinoDoc doc, out List<CopyError> errors)
    {
      errors = new();
      if (FileSettingsService.PreventSettingsWriteOut)
        return false;

#pragma warning disable CS0618
      WindowLayoutFile.WriteFile(doc);
#pragma warning restore CS0618
      foreach (RuiFile ruiFile in RuiCache.GlobalInstance.Files)
      {
        RuiFileSerializer serializer = new RuiFileSerializer(ruiFile);
        if (!serializer.TrySerialize())
        {
          errors.Add(new CopyError(ruiFile.Name.GetText(), CopyErrorSeverity.Important));
        }
      }

      return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
    }

    /// <summary>
    /// For each "Scheme__*" folder under the data folder's "settings" folder, this rewrites every
    /// file in "workspaces" plus "containers.xml". The "settings" folder is created if it is
    /// missing. "from" is the last segment of source and "to" is the data folder's name.
    /// </summary>
    public static bool TryReplaceWorkspaceRelativePaths(string source, out List<CopyError> errors)
    {
      errors = new();
      try
      {
        string actualDataDirectory = CleanedDataDirectory;
        string rhsSettingsDir = Path.Combine(actualDataDirectory, "settings");
        if(!Directory.Exists(rhsSettingsDir))
        {
          if (!Directory.CreateDirectory(rhsSettingsDir).Exists)
            return false;
        }

        string from = string.IsNullOrEmpty(source) ? string.Empty : new DirectoryInfo(source).Name;
        string to = new DirectoryInfo(CleanedDataDirectory).Name;
        
        foreach (string schemeDir in Directory.EnumerateDirectories(rhsSettingsDir, "Scheme__*"))
        {
          List<string> files = [];

          string workspacesDir = Path.Combine(schemeDir, "workspaces");
          if(Directory.Exists(workspacesDir))
            files.AddRange(Directory.EnumerateFiles(workspacesDir));

          string containersFile = Path.Combine(schemeDir, "containers.xml");
          if(File.Exists(containersFile))
            files.Add(containersFile);

          foreach (string filePath in files)
          {
            string data = File.ReadAllText(filePath);
            ReplacePaths(data, filePath, actualDataDirectory, from, to);
          }
        }

        return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
      }
      catch (Exception ex)
      {
        errors.Add(new CopyError(ex.Message, CopyErrorSeverity.Important));
      }
      return false;
    }

    /// <summary>
    /// This merely performs <see cref="string.Replace(string, string?)"/>,
    /// but makes sure that certain prefixed directories under My Documents\Rhinoceros
    /// its replaced with the appropriate path for the imported settings recipe.
    /// </summary>
    /// <remarks>
    /// If the path belongs to a plugin, we simply find that plugin for the
    /// corresponding version and replace the path with the actual path.
    /// </remarks>
    private static void ReplacePaths(string data, string workspacePath, string dataDirectory, string fromPath, string toPath)
    {
      // Walks each "<file_name" element and takes the text between the first ">" after the tag and
      // the next "</" as the path. A path to an existing file gets its folder name swapped. A path
      // that resolves under the data folder becomes absolute. An absolute path to a missing .rui
      // file is looked up by name. Each Replace changes every occurrence in the whole text, and
      // the file is always written back.
      string key = "<file_name";
      int index = 1;
      while (index > 0)
      {
        index = data.IndexOf(key, index);
        if (index < 0)
          break;

        index += key.Length;
        int sIndex =data.IndexOf(">", index)+1;
        int eIndex = data.IndexOf("</", sIndex);

        string value = data.Substring(sIndex, eIndex - sIndex);
        // The next search starts after this value's closing tag.
        index = eIndex;

        string absPath = string.Empty;
        if(File.Exists(value))
        {
          data = data.Replace(value, value.Replace(fromPath, toPath));
        }
        else if(TryGetAbsolutePath(value, dataDirectory, out absPath))
        {
          data = data.Replace(value, absPath);
        }
        else if(PathIsRealPath(value))
        {
          data = ReplaceForeignPath(data, value);
        }
      }

      File.WriteAllText(workspacePath, data);
    }

    /// <summary>
    /// Returns true when the text parses as an absolute URI. On Windows, "C:\a\b.rui" parses as a
    /// file URI, while "UI\b.rui" does not.
    /// </summary>
    private static bool PathIsRealPath(string relPath)
    {
      try
      {
        new Uri(relPath, UriKind.Absolute);
        return true;
      }
      catch{ return false; }
    }

    /// <summary>
    /// Only .rui paths are handled. The last path segment is searched for anywhere under the data
    /// folder, and the first match in enumeration order replaces every occurrence of the path. For
    /// example, "D:\old\tools.rui" becomes the first "tools.rui" found.
    /// </summary>
    private static string ReplaceForeignPath(string data, string relPath)
    {
      if(string.IsNullOrEmpty(relPath))
        return data;

      if(!relPath.EndsWith(".rui"))
        return data;

      string[] names = relPath.Split(['\\', '/']);
      if(names == null || names.Length == 0)
        return data;
      
      string name = names.Last();

      string[] files = Directory.EnumerateFiles(FileSettings.GetDataFolder(true), name, SearchOption.AllDirectories).ToArray();
      if(!files.Any())
        return data;

      string fullPath = files.First();

      data = data.Replace(relPath, fullPath);
      return data;
    }

    /// <remarks>
    /// If the path belongs to a plugin, we simply find that plugin for the
    /// corresponding version and replace the path with the actual path.
    /// </remarks>
    private static bool TryGetAbsolutePath(string relPath, string dataDirectory, out string path)
    {
      try
      {
        // Captures the non-whitespace text after the first slash or backslash. For example,
        // "UI\sub\a.rui" gives "sub\a.rui", and a path with no separator gives an empty name.
        string name = System.Text.RegularExpressions.Regex.Match(relPath, @"[/\\]([\S]+)").Groups[1].Value;

        // Try for external files .. etc
        if (relPath.StartsWith("external"))
        {
          // The path is built without checking that the file exists. Path.Combine with a non-empty
          // data folder never returns an empty string, so this branch returns true.
          path = Path.Combine(dataDirectory, "external", name);
          return !string.IsNullOrEmpty(path);
        }
        else if (relPath.StartsWith("Scheme__") && relPath.Contains("imported_rui_files"))
        {
          // The whole relative path is kept and placed under the "settings" folder.
          path = Path.Combine(dataDirectory, "settings", relPath); // relPath is already Scheme__default\imported_rui_files... etc
          return !string.IsNullOrEmpty(path);
        }
        else if (relPath.StartsWith("UI"))
        {
          path = Path.Combine(dataDirectory, "UI", name);
          return !string.IsNullOrEmpty(path);
        }
        else if (relPath.StartsWith("packages"))
        {
          // Package RUI files are searched in a "packages" folder beside the data folder, under a
          // subfolder named Major.Minor from RhinoApp.Version. Matching uses EndsWith, so any
          // subfolders in name must match the tail of the found path.
          string packagesDir = Path.Combine(Path.GetDirectoryName(dataDirectory), "packages");
          string ruiPackagesDir = Path.Combine(packagesDir, $"{RhinoApp.Version.Major}.{RhinoApp.Version.Minor}");
          foreach (string file in Directory.EnumerateFiles(ruiPackagesDir, "*.rui", SearchOption.AllDirectories))
          {
            if (file.EndsWith(name))
            {
              path = file;
              return !string.IsNullOrEmpty(path);
            }
          }
        }
        else if (relPath.StartsWith("Plug-ins"))
        {
          // Plug-in RUI files are searched recursively under the data folder's "Plug-ins" folder,
          // matched by the tail of the path.
          foreach (string rui in Directory.EnumerateFiles(Path.Combine(dataDirectory, "Plug-ins"), "*.rui", SearchOption.AllDirectories))
          {
            if (rui.EndsWith(name))
            {
              path = rui;
              return !string.IsNullOrEmpty(path);
            }
          }
        }
      }
      catch { }

      path = string.Empty;
      return false;
    }

    /// <summary>
    /// On non-Windows systems, copies the License Manager folder, ra_cache.txt and the keypairs
    /// folder from source into the data folder. On Windows it does nothing and returns true.
    /// Missing source folders add no errors. A missing ra_cache.txt also passes, because ForceCopy
    /// treats a failed .txt copy as success.
    /// </summary>
    public static bool CopyAcrossPreviousLicenseInfo(string source)
    {
      if (!HostUtils.RunningOnWindows)
      {
        List<CopyError> errors = new();

        const string licenseManger = "License Manager";
        const string keyPairName = "keypairs";
        const string raCache = "ra_cache.txt";

        // license manager
        string srcLicenseMgr = Path.Combine(source, licenseManger);
        string destLicenseMgr = Path.Combine(CleanedDataDirectory, licenseManger);
        errors.AddRange(CloneDirectories(srcLicenseMgr, destLicenseMgr));
      
        // cache
        string srcCache = Path.Combine(source, raCache);
        string destCache = Path.Combine(CleanedDataDirectory, raCache);
        if (!ForceCopy(srcCache, destCache, out CopyError error))
        {
          errors.Add(error);
        }
      
        // key pairs
        string srcKeyPairs = Path.Combine(source, keyPairName);
        string destKeyPairs = Path.Combine(CleanedDataDirectory, keyPairName);
        errors.AddRange(CloneDirectories(srcKeyPairs, destKeyPairs));

        return errors.All((e) => e.Severity == CopyErrorSeverity.Unimportant);
      }
      return true;
    }

    /// <summary>
    /// For example, major version N on macOS gives "Settings_N_mac.rhsettings". An unrecognised OS
    /// gives "Settings_N_.rhsettings".
    /// </summary>
    public static string DefaultRhinoSettingsFileName => $"Settings_{RhinoApp.Version.Major}_{OsName}{RhinoSettingFileExtension}";
    private static string OsName
    {
      get
      {
        if (HostUtils.RunningOnWindows)
          return "win";

        if (HostUtils.RunningOnOSX)
          return "mac";

        if (HostUtils.RunningOnLinux)
          return "linux";

        return string.Empty;
      }
    }

    /// <summary>
    /// A fixed folder under the user's temp path. It is not created here.
    /// </summary>
    static public string TempSupportFolder => Path.Combine(Path.GetTempPath(), "temp-support-zip");

    /// <summary>
    /// Logs the message with a newline and returns false, so catch blocks can return its result
    /// directly.
    /// </summary>
    public static bool FailWithDebugMessage(string message)
    {
      HostUtils.LogDebugEvent(message + "\n");
      return false;
    }
  }
}
