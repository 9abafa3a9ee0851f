// 029, script projects: loads a project file and packages it into a plug-in and a package.
using System;
using System.IO;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using RhinoCodePlatform.Projects;
using RhinoCodePlatform.Rhino3D;

namespace Examples
{
  static class ProjectExample
  {
    public static void Run()
    {
      // The script runtime as the host's script plug-in starts it.
      Registrar.StartScriptingLanguages(LanguageSpec.Any, true);
      var file = Path.Combine(Path.GetDirectoryName(typeof(ProjectExample).Assembly.Location), "examples", "project", "Points.rhproj");

      var project = (Rhino3DProject)RhinoCode.ProjectServers.CreateProject(new Uri(file));
      Console.WriteLine($"Project {project.Identity.Name} {project.Identity.Version}, commands: {string.Join(", ", project.GetCommands().Select(c => c.CommandName))}");
      project.Package(project.Host, project.Settings.PackageBuild, new Progress<ProgressReport>());

      var build = Path.Combine(project.Settings.GetBuildPathAt(project.Storage).LocalPath, project.Settings.PackageBuild.Slug);
      foreach (var built in Directory.GetFiles(build))
        Console.WriteLine($"Built {Path.GetFileName(built)}");
    }
  }
}
