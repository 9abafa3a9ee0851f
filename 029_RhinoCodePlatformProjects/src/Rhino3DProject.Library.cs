using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Projects;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// The codes a Rhino3D project holds, the server that serves it, and what it builds for.
  /// </summary>
  public partial class Rhino3DProject
  {
    /// <summary>
    /// A new project made on a host, which its builds and project files name.
    /// </summary>
    public Rhino3DProject(Host host, Guid id, Rhino3DProjectSettings settings) : this(id, settings)
    {
      Host = host;
    }

    /// <summary>
    /// The registered server of Rhino3D projects.
    /// </summary>
    public override IProjectServer Server => RhinoCode.ProjectServers.OfType<BaseRhino3DProjectServer>().FirstOrDefault();

    /// <summary>
    /// The project as a built plug-in carries it, and back.
    /// </summary>
    public static string Serialize(Rhino3DProject project) => EncryptProject(project);

    public static Rhino3DProject Deserialize(string data) => DecryptProject<Rhino3DProject>(data);

    /// <summary>
    /// The hosts a project builds for: Rhino 8 and Rhino 7.
    /// </summary>
    public override IEnumerable<ProjectPackageBuild> PackageBuilds => new[] { CreateBuildTarget(FIRST_SUPPORTED_RHINO), s_r7Target };

    public override IEnumerable<ProjectPackageServer> PackageServers => Enumerable.Empty<ProjectPackageServer>();

    /// <summary>
    /// A code already in the project (same code or same file) is returned as it is.
    /// </summary>
    public override Rhino3DProjectCode Add(Rhino3DProjectCode code)
    {
      var existing = GetCodes().FirstOrDefault(c => c.Equals(code) || (c.HasUri() && c.EqualsUri(code)));
      if (existing is not null)
        return existing;

      LockAndAdd(code);
      return code;
    }

    /// <summary>
    /// Codes hang from the project itself: the path only says the code belongs to this project.
    /// </summary>
    public override Rhino3DProjectCode Add(Rhino3DProjectPath path, Rhino3DProjectCode code) => Add(code);

    public override Rhino3DProjectCode Relink(Guid id, Uri uri)
    {
      var code = FindCode(id) ?? throw new ProjectException($"Project has no code {id}");
      code.Relink(uri);
      return code;
    }

    public override Rhino3DProjectCode Remove(Guid id)
    {
      var code = FindCode(id);
      if (code is not null)
        LockAndRemove(code);
      return code;
    }

    /// <summary>
    /// A preview is a build.
    /// </summary>
    public override void Preview(Host host, ProjectPackageBuild build, IProgress<ProgressReport> progress) => Package(host, build, progress);
  }
}
