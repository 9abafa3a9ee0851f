using System.IO;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// A file a build made.
  /// </summary>
  public sealed class BuildFile
  {
    public BuildFile(string path) => Path = path;

    public string Path { get; }

    public string Name => System.IO.Path.GetFileName(Path);

    public bool Exists => File.Exists(Path);
  }
}
