using System;
using System.Linq;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Storage;

namespace RhinoCodePlatform.Projects.Plugin
{
  /// <summary>
  /// What a build is about: the build project (a snapshot of the project), the host and target it
  /// builds for, and where it builds.
  /// </summary>
  public sealed class BuildInfo
  {
    public BuildInfo(Host host, ProjectPackageBuild target, Rhino3DProject project)
    {
      Host = host;
      Target = target;
      Project = project;
      BuildPath = project.Settings.BuildPath.ToNormPath();
      Version = project.Identity.Version.ToString();
      string name = new string((project.Identity.Name ?? string.Empty).Where(char.IsLetterOrDigit).ToArray());
      Name = name.Length > 0 ? name : "Plugin";
    }

    public Host Host { get; }

    public ProjectPackageBuild Target { get; }

    public Rhino3DProject Project { get; }

    /// <summary>The folder the build writes to.</summary>
    public string BuildPath { get; }

    /// <summary>The plug-in's version, the project's.</summary>
    public string Version { get; }

    /// <summary>The plug-in's name: the project name, letters and digits only.</summary>
    public string Name { get; }

    public Guid PluginId => Project.Id;
  }
}
