using System;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// Where a Rhino3D project builds to, and for which host.
  /// </summary>
  public class Rhino3DProjectSettings : ProjectSettings
  {
    [DataConstructor]
    public Rhino3DProjectSettings() { }

    public Rhino3DProjectSettings(ProjectPackageBuild packageBuild) => PackageBuild = packageBuild;

    public Rhino3DProjectSettings(Rhino3DProjectSettings settings) : base(settings) { }

    /// <summary>
    /// The build path; a relative one is taken from the folder of the project's storage.
    /// </summary>
    public Uri GetBuildPathAt(IStorage storage)
    {
      if (!BuildPath.IsAbsoluteUri && storage?.Uri is Uri uri)
        return new Uri(uri, BuildPath);
      return BuildPath;
    }
  }
}
