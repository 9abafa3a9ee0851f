// Stand-in for the host's render content manager: copies the render content shipped beside the host
// ("Render Content/<kind>" in the host's folder) into the user's content folder of that kind.
using System.IO;

namespace Rhino.ContentManager
{
  public class ContentManager
  {
    /// <summary>The kind of content to restore.</summary>
    public ContentManagerType Type { get; set; } = ContentManagerType.RenderMaterial;
    /// <summary>Whether the content folders take localized names (the stand-in host is in English only).</summary>
    public bool ShouldLocalize { get; set; }

    static string KindFolder(ContentManagerType type)
    {
      switch (type)
      {
        case ContentManagerType.RenderEnvironment: return "Environments";
        case ContentManagerType.RenderTexture: return "Textures";
        default: return "Materials";
      }
    }

    /// <summary>The folder shipped with the host that holds the content of this kind.</summary>
    public string SourceContentPath => Path.Combine(Path.GetDirectoryName(typeof(ContentManager).Assembly.Location), "Render Content", KindFolder(Type));

    /// <summary>The user's folder the content of this kind is restored to.</summary>
    public string TargetContentPath => Path.Combine(ApplicationSettings.FileSettings.GetDataFolder(true), "Render Content", KindFolder(Type));

    /// <summary>Copies the shipped content of the kind (files and subfolders) into the target folder,
    /// replacing files of the same name; false when the host ships no content of that kind.</summary>
    public bool RestoreContent()
    {
      var source = SourceContentPath;
      if (!Directory.Exists(source)) return false;
      var target = TargetContentPath;
      foreach (var file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
      {
        var dest = Path.Combine(target, file.Substring(source.Length).TrimStart(Path.DirectorySeparatorChar));
        Directory.CreateDirectory(Path.GetDirectoryName(dest));
        File.Copy(file, dest, true);
      }
      Directory.CreateDirectory(target);
      return true;
    }
  }
}
