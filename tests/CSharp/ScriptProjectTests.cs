/*
 * Builds script projects into host plug-ins and checks the results inside the host. Each test
 * first loads the script runtime's plug-in into a command registry, which registers the project
 * server used to read, build and invoke projects. Rhino command projects are read from a .rhproj
 * file, packaged into a .yak and an .rhp, and then loaded from a separate folder. Grasshopper
 * projects made by NewProject from a folder of scripts are packaged into a .gha whose components
 * run in a Grasshopper document, and a legacy .rhc project is read but cannot be stored.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using RhinoCodePlatform.Projects;
using RhinoCodePlatform.Projects.Plugin;
using RhinoCodePlatform.Rhino3D;
using Grasshopper.Kernel;
using Rhino.Runtime.Code.Platform;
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
      // The host starts its Eto platform and loads the script runtime's plug-in at its start: its
      // project server runs the built commands.
      EtoPlatform.Start();
      // Loading the plug-in registers its project server with RhinoCode.ProjectServers, which
      // CreateProject below relies on.
      new Host.CommandRegistry().LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      // The scripts ask for what they draw; the project file's entries name no language: each
      // script tells its own.
      File.WriteAllText(Path.Combine(dir, "AddPoint.cs"), "// #! csharp\nRhino.Input.RhinoGet.GetPoint(\"Point\", false, out var point);\nRhino.RhinoDoc.ActiveDoc.Objects.AddPoint(point);\n");
      File.WriteAllText(Path.Combine(dir, "AddLine.py"), "#! python 3\nimport Rhino\nrc, length = Rhino.Input.RhinoGet.GetNumber('Length', False, 0.0)\n"
        + "doc.Objects.AddLine(Rhino.Geometry.Point3d(0, 0, 0), Rhino.Geometry.Point3d(length, 0, 0))\n");
      var file = Path.Combine(dir, "Points.rhproj");
      // The project file lists two Rhino commands by relative uri. Its package build setting
      // targets Rhino 8 with slug "rh8", which names the build subfolder and ends the package file
      // name.
      File.WriteAllText(file, "{ \"host\": { \"name\": \"Rhino3D\", \"version\": \"8.11\", \"os\": \"linux\", \"arch\": \"x64\" }, \"id\": \"" + Guid.NewGuid() + "\", \"identity\": { \"name\": \"Points\", \"version\": \"0.1.0\" },"
        + " \"settings\": { \"packageBuild\": { \"host\": { \"name\": \"Rhino3D\", \"version\": \"8.*\" }, \"title\": \"Rhino3D (8.*)\", \"slug\": \"rh8\" } }, \"codes\": ["
        + " { \"codeType\": \"RhinoCodePlatform.Projects.Rhino3DCommand\", \"id\": \"" + Guid.NewGuid() + "\", \"title\": \"AddPoint\", \"uri\": \"AddPoint.cs\" },"
        + " { \"codeType\": \"RhinoCodePlatform.Projects.Rhino3DCommand\", \"id\": \"" + Guid.NewGuid() + "\", \"title\": \"AddLine\", \"uri\": \"AddLine.py\" } ] }");
      var project = (Rhino3DProject)RhinoCode.ProjectServers.CreateProject(new Uri(file));
      // The commands keep the order of the file's codes array.
      Assert.Equal(new[] { "AddPoint", "AddLine" }, project.GetCommands().Select(c => c.CommandName));

      project.Package(project.Host, project.Settings.PackageBuild, new Progress<ProgressReport>());

      string buildPath = Path.Combine(dir, "build", "rh8");
      // The yak name joins the lowercased project name, its version and the slug:
      // points-0.1.0-rh8.
      Assert.True(File.Exists(Path.Combine(buildPath, "points-0.1.0-rh8.yak")));
      // The plug-in carries its scripts: it runs without the project's files. The host loads it from its
      // plug-in folder, though it reaches the host's API only through its base classes.
      File.Delete(Path.Combine(dir, "AddPoint.cs"));
      // With the sources deleted, the commands can only run from the scripts carried in the
      // plug-in.
      File.Delete(Path.Combine(dir, "AddLine.py"));
      var folder = Directory.CreateDirectory(Path.Combine(dir, "host")).FullName;
      File.Copy(Path.Combine(buildPath, "Points.rhp"), Path.Combine(folder, "Points.rhp"));
      var registry = new Host.CommandRegistry();
      registry.LoadFolder(folder, TextWriter.Null);
      var objects = Rhino.RhinoDoc.ActiveDoc.Objects;
      int count = objects.Count;
      // The text after each command name answers its prompt: the point 1,2,3, then the length 4.
      registry.RunLine("AddPoint 1,2,3");
      registry.RunLine("AddLine 4");
      // Each command adds exactly one object.
      Assert.Equal(count + 2, objects.Count);
      Assert.Equal(new Rhino.Geometry.Point3d(1, 2, 3), objects.OfType<Rhino.DocObjects.PointObject>().Last().PointGeometry.Location);
      // The line runs from the origin to (4, 0, 0), so its length is 4, compared to 9 decimal
      // places.
      Assert.Equal(4.0, objects.OfType<Rhino.DocObjects.CurveObject>().Last().CurveGeometry.GetLength(), 9);
    }

    static Rhino3DProject NewProject(string dir, string name)
    {
      // Builds a target for Rhino 8; the settings put output under dir/build, with a trailing
      // slash so the Uri names the folder.
      var target = Rhino3DProject.CreateBuildTarget(8);
      var settings = new Rhino3DProjectSettings(target) { BuildPath = new Uri(Path.Combine(dir, "build") + "/") };
      var project = new Rhino3DProject(new Rhino.Runtime.Code.Platform.Host("Rhino3D", new Version(8, 11)), Guid.NewGuid(), settings);
      project.Identity.Name = name;
      return project;
    }

    [Fact]
    public void HostPlugInRegistersTheProjectServer()
    {
      // The host loads the script runtime's plug-in, as at its start.
      new Host.CommandRegistry().LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);

      var project = new Rhino3DProject();
      // A new project is bound to the registered server, which reads .rhproj files.
      var server = Assert.IsAssignableFrom<BaseRhino3DProjectServer>(project.Server);
      Assert.Contains(server, RhinoCode.ProjectServers.WhereReads(new Uri("file:///tmp/points.rhproj")));

      // A built plug-in hands the server its project as it carries it.
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      var built = NewProject(dir, "Points");
      var context = new InvokeContext();
      // The deserialize endpoint needs all three inputs (the assembly carrying the project, its id
      // and its serialized data) and returns the project in the outputs.
      context.Inputs["projectAssembly"] = GetType().Assembly;
      context.Inputs["projectId"] = built.Id;
      context.Inputs["projectData"] = Rhino3DProject.Serialize(built);
      Assert.True(server.TryInvoke("plugins/v1/deserialize", context));
      Assert.True(context.Outputs.TryGet("project", out Rhino3DProject read));
      Assert.Equal(built.Id, read.Id);

      // Unknown endpoints and missing inputs are not handled.
      Assert.False(server.TryInvoke("plugins/v1/deserialize", new InvokeContext()));
      Assert.False(server.TryInvoke("plugins/v0/none", context));
    }

    [Fact]
    public void ScriptProjectBuildsIntoGrasshopperPlugin()
    {
      new Host.CommandRegistry().LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      var components = Directory.CreateDirectory(Path.Combine(dir, "Points")).FullName;
      File.WriteAllText(Path.Combine(components, "AddPoint.cs"), "// #! csharp\nRhino.RhinoDoc.ActiveDoc.Objects.AddPoint(1, 2, 3);\n");
      // Broken.cs does not compile; it still becomes a component, which reports an error when
      // solved.
      File.WriteAllText(Path.Combine(components, "Broken.cs"), "// #! csharp\nint x = 1 +;\n");
      var project = NewProject(dir, "PointTools");
      // The component source is the folder itself; its name, Points, becomes the components'
      // subcategory.
      project.Add(new Rhino3DComponentSource(new Uri(components + "/")));

      project.Package(project.Host, project.Settings.PackageBuild, new Progress<ProgressReport>());

      // The build folder is named by the package build's slug, and the .gha by the project name.
      string gha = Path.Combine(dir, "build", project.Settings.PackageBuild.Slug, "PointTools.gha");
      Assert.True(File.Exists(gha));
      var assembly = Assembly.LoadFrom(gha);
      // Exactly one type in the built assembly describes it to Grasshopper; its Name is the
      // project name.
      var info = (GH_AssemblyInfo)Activator.CreateInstance(assembly.GetTypes().Single(t => typeof(GH_AssemblyInfo).IsAssignableFrom(t)));
      Assert.Equal("PointTools", info.Name);
      var built = assembly.GetTypes().Where(t => typeof(ProjectComponent).IsAssignableFrom(t))
        .Select(t => (GH_Component)Activator.CreateInstance(t)).OrderBy(c => c.Name).ToArray();
      Assert.Equal(new[] { "AddPoint", "Broken" }, built.Select(c => c.Name));
      var component = built[0];
      Assert.Equal("Points", component.SubCategory);

      var document = new GH_Document { Enabled = true };
      document.AddObject(component, false);
      document.AddObject(built[1], false);
      int count = Rhino.RhinoDoc.ActiveDoc.Objects.Count;
      // Solving the document runs each component's script; AddPoint adds one point to the active
      // document.
      document.NewSolution(false);
      Assert.Empty(component.RuntimeMessages(GH_RuntimeMessageLevel.Error));
      Assert.Equal(count + 1, Rhino.RhinoDoc.ActiveDoc.Objects.Count);
      // A script that does not compile is reported on its component.
      Assert.NotEmpty(built[1].RuntimeMessages(GH_RuntimeMessageLevel.Error));
    }
      [Fact]
    public void BuiltComponentTakesTheInputsAndOutputsItsScriptDeclares()
    {
      new Host.CommandRegistry().LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      var components = Directory.CreateDirectory(Path.Combine(dir, "Maths")).FullName;
      // The input and output header comments become the component's parameters a and c.
      File.WriteAllText(Path.Combine(components, "Double.cs"), "// #! csharp\n// input: a\n// output: c\nc = a * 2;\n");
      var project = NewProject(dir, "MathTools");
      project.Add(new Rhino3DComponentSource(new Uri(components + "/")));
      project.Package(project.Host, project.Settings.PackageBuild, new Progress<ProgressReport>());

      var assembly = Assembly.LoadFrom(Path.Combine(dir, "build", project.Settings.PackageBuild.Slug, "MathTools.gha"));
      var component = (GH_Component)Activator.CreateInstance(assembly.GetTypes().Single(t => typeof(ProjectComponent).IsAssignableFrom(t)));
      Assert.Equal("a", Assert.Single(component.Params.Input).Name);
      Assert.Equal("c", Assert.Single(component.Params.Output).Name);

      var document = new GH_Document { Enabled = true };
      var number = new Grasshopper.Kernel.Parameters.Param_Number();
      number.SetPersistentData(21.0);
      document.AddObject(number, false);
      document.AddObject(component, false);
      // Wires the number 21 into input a, so the solution sets output c to 42.
      component.Params.Input[0].AddSource(number);
      document.NewSolution(false);

      Assert.Empty(component.RuntimeMessages(GH_RuntimeMessageLevel.Error));
      // The single output item is converted from its script value to a double.
      Assert.Equal(42.0, Convert.ToDouble(component.Params.Output[0].VolatileData.AllData(true).Single().ScriptVariable()));
    }
      [Fact]
    public void LegacyCompilerProjectIsReadAndNotWritten()
    {
      new Host.CommandRegistry().LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      File.WriteAllText(Path.Combine(dir, "Hello.py"), "print('hello')\n");
      var file = Path.Combine(dir, "Old.rhc");
      // The legacy XML names the plug-in, a semantic version with prerelease and build parts, a
      // minimum host version and one hidden command.
      File.WriteAllText(file, "<RhinoScriptCompilerProject><Plugin><PluginName>Old</PluginName><SemanticVersion>1.2.3-beta+4</SemanticVersion>"
        + "<MinimumRhinoVersion>7.0</MinimumRhinoVersion></Plugin><Commands><Command><Path>Hello.py</Path><Name>SayHello</Name><Type>Hidden</Type></Command>"
        + "</Commands></RhinoScriptCompilerProject>");

      var project = Assert.IsType<Rhino3DProject>(RhinoCode.ProjectServers.CreateProject(new Uri(file)));

      Assert.Equal("Old", project.Identity.Name);
      // "1.2.3-beta+4" splits into major 1, minor 2, patch 3, label beta and build 4.
      Assert.Equal(new Rhino.Runtime.Code.Projects.ProjectVersion(1, 2, 3, "beta", 4), project.Identity.Version);
      // A minimum version of 7.0 makes the package's host a legacy one.
      Assert.True(Rhino3DProject.IsLegacyHost(project.Settings.PackageBuild.Host));
      var command = Assert.Single(project.GetCommands());
      Assert.Equal("SayHello", command.CommandName);
      Assert.Equal(Rhino3DCommandKind.Hidden, command.Kind);
      // The command path is resolved against the project file's folder.
      Assert.Equal(Path.Combine(dir, "Hello.py"), command.Uri.LocalPath);
      // The older compiler's scripts predate Python 3.
      Assert.True(Rhino.Runtime.Code.Languages.LanguageSpec.Python2.Matches(command.LanguageSpec));
      // The older format is only read: the project is saved as a new project file.
      Assert.Throws<Rhino.Runtime.Code.Projects.ProjectReadOnlyStorageException>(() => project.Store());
    }
  }
}
