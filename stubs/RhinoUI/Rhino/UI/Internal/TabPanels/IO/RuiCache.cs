// Stand-in for the host's cache of loaded toolbar files (RUI): the files of the data folder's "UI" folder are loaded
// when the cache is first used; more are added as they are opened.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Rhino.UI.Internal.TabPanels.IO
{
  public class RuiCache
  {
    static RuiCache s_instance;
    readonly List<RuiFile> m_files = new List<RuiFile>();

    public static RuiCache GlobalInstance
    {
      get
      {
        if (s_instance == null)
        {
          s_instance = new RuiCache();
          var folder = Path.Combine(Rhino.ApplicationSettings.FileSettings.GetDataFolder(true), "UI");
          if (Directory.Exists(folder))
          {
            foreach (var path in Directory.GetFiles(folder, "*.rui").OrderBy(p => p, StringComparer.Ordinal))
            {
              if (AssembledSerialization.TryDeserialize(path, out var file).IsSuccess)
                s_instance.TryAddRuiFile(file);
            }
          }
        }
        return s_instance;
      }
    }

    public IEnumerable<RuiFile> Files => m_files.ToArray();

    /// <summary>True for a file installed with a plug-in (in a "packages" or "Plug-ins" folder).</summary>
    public static bool FileLivesInPlugIn(string filePath)
    {
      if (string.IsNullOrEmpty(filePath))
        return false;
      var parts = filePath.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
      return parts.Any(p => p.Equals("packages", StringComparison.OrdinalIgnoreCase) || p.Equals("Plug-ins", StringComparison.OrdinalIgnoreCase));
    }

    public bool TryGetRuiFile(string filePath, out RuiFile file)
    {
      var full = string.IsNullOrEmpty(filePath) ? null : Path.GetFullPath(filePath);
      file = full == null ? null : m_files.FirstOrDefault(f => !string.IsNullOrEmpty(f.FilePath) && Path.GetFullPath(f.FilePath) == full);
      return file != null;
    }

    public bool TryGetRuiFile(Guid id, out RuiFile file)
    {
      file = m_files.FirstOrDefault(f => f.Id == id);
      return file != null;
    }

    /// <summary>Adds the file; false when a file of its id or path is loaded already.</summary>
    public bool TryAddRuiFile(RuiFile file)
    {
      if (file == null || m_files.Any(f => f.Id == file.Id) || TryGetRuiFile(file.FilePath, out _))
        return false;
      m_files.Add(file);
      return true;
    }

    /// <summary>Removes the file, first writing it to its path when <paramref name="save"/>; false when it is not loaded
    /// or can't be saved.</summary>
    public bool TryRemoveRuiFile(RuiFile file, bool save)
    {
      if (file == null || !m_files.Contains(file))
        return false;
      if (save && !new RuiFileSerializer(file).TrySerialize())
        return false;
      return m_files.Remove(file);
    }
  }
}
