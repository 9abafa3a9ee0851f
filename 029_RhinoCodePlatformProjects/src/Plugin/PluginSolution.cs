using System.Collections.Generic;
using System.IO;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// The sources a build generates, written to a folder of the build when the build is done.
  /// </summary>
  public sealed class PluginSolution
  {
    readonly Dictionary<string, string> m_files = new Dictionary<string, string>();

    public PluginSolution(BuildInfo buildInfo, string folder)
    {
      Path = System.IO.Path.Combine(buildInfo.BuildPath, folder);
    }

    /// <summary>The folder the sources are written to.</summary>
    public string Path { get; }

    public IEnumerable<string> FileNames => m_files.Keys;

    public void AddFile(string name, string text) => m_files[name] = text;

    public void Create()
    {
      Directory.CreateDirectory(Path);
      foreach (var file in m_files)
        File.WriteAllText(System.IO.Path.Combine(Path, file.Key), file.Value);
    }
  }
}
