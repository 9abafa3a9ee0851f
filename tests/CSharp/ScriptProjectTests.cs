using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization.Json;
using RhinoCodePlatform.Projects;
using RhinoCodePlatform.Projects.Plugin;
using Xunit;

namespace Tests
{
  [Collection(ScriptRuntime.Collection)]
  public class ScriptProjectTests
  {
    static ScriptProjectTests() => ScriptRuntime.Start();

    [Fact]
    public void ScriptProjectBuildsIntoPlugin()
    {
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      File.WriteAllText(Path.Combine(dir, "AddPoint.cs"), "// #! csharp\nRhino.RhinoDoc.ActiveDoc.Objects.AddPoint(1, 2, 3);\n");
      var target = Rhino3DProject.CreateBuildTarget(8);
      var settings = new Rhino3DProjectSettings(target) { BuildPath = new Uri(Path.Combine(dir, "build") + "/") };
      var project = new Rhino3DProject(new Rhino.Runtime.Code.Platform.Host("Rhino3D", new Version(8, 11)), Guid.NewGuid(), settings);
      project.Identity.Name = "Points";
      project.Add(new Rhino3DCommand(Rhino3DCommandKind.Normal, new Uri(Path.Combine(dir, "AddPoint.cs"))));

      // The project as its file holds it.
      var read = JsonStream.Read<Rhino3DProject>(JsonStream.Write(project));
      Assert.Equal(project.Id, read.Id);
      Assert.Equal("AddPoint", Assert.Single(read.GetCommands()).CommandName);

      read.Package(read.Host, target, new Progress<ProgressReport>());

      string buildPath = Path.Combine(dir, "build", target.Slug);
      Assert.True(File.Exists(Path.Combine(buildPath, "points-" + project.Identity.Version + "-" + target.Slug + ".yak")));
      var registry = new Host.CommandRegistry();
      registry.LoadAssembly(Assembly.LoadFrom(Path.Combine(buildPath, "Points.rhp")), TextWriter.Null);
      int count = Rhino.RhinoDoc.ActiveDoc.Objects.Count;
      Assert.Equal("Success", registry.RunCommand("AddPoint"));
      Assert.Equal(count + 1, Rhino.RhinoDoc.ActiveDoc.Objects.Count);
    }
  }
}
