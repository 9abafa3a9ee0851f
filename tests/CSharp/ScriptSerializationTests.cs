/*
 * Writes runtime objects out and reads them back, then checks what survives. JsonStream carries a
 * DateTime's kind and milliseconds, a script template that must still run once read, a storage
 * site theme, a directory library with its listed scripts, and a package build's generated title.
 * A Rhino project file keeps its id, name and command. The class shares the runtime started by
 * ScriptRuntime.Start and its collection, so it never runs beside ScriptRuntimeTests.
 */
using System;
using System.IO;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Languages.Roslyn;
using Rhino.Runtime.Code.Serialization.Json;
using Rhino.Runtime.Code.Storage.Local;
using RhinoCodePlatform.Projects;
using RhinoCodePlatform.Rhino3D;
using Xunit;

namespace Tests
{
  [Collection(ScriptRuntime.Collection)]
  public class ScriptSerializationTests
  {
    static ScriptSerializationTests() => ScriptRuntime.Start();

    /// <summary>
    /// A minimal ISerializable whose Read and Write use the same "when" key, so only JsonStream's
    /// DateTime handling is tested.
    /// </summary>
    class Stamp : Rhino.Runtime.Code.Serialization.ISerializable
    {
      public DateTime When;
      public void Read(Rhino.Runtime.Code.Serialization.IReader reader) => When = reader.ReadDateTime("when");
      public void Write(Rhino.Runtime.Code.Serialization.IWriter writer) => writer.WriteDateTime("when", When);
    }

    [Fact]
    public void DateKeepsItsMillisecondsAndKindThroughJson()
    {
      // DateTime equality compares ticks only, so the 123 ms are checked by Equal and the Utc kind
      // needs its own assertion.
      var when = new DateTime(2024, 5, 6, 7, 8, 9, 123, DateTimeKind.Utc);
      var read = JsonStream.Read<Stamp>(JsonStream.Write(new Stamp { When = when }));
      Assert.Equal(when, read.When);
      Assert.Equal(DateTimeKind.Utc, read.When.Kind);
    }

    [Fact]
    public void CodeRoundTripsThroughJsonAndRuns()
    {
      var code = RhinoCode.CreateCode("// #! csharp\nc = a * 2;\n");
      code.Title = "double";

      string json = JsonStream.Write(new TemplateScript(code));
      var read = JsonStream.Read<TemplateScript>(json);

      Assert.Equal("double", read.Title);
      // CreateCode builds new code from the read template; the input and output are declared on
      // the copy, and 21 * 2 gives 42.
      var copy = read.CreateCode();
      copy.Inputs.Add("a");
      copy.Outputs.Add("c");
      var context = new RunContext("test");
      context.Inputs.Set("a", 21);
      context.Outputs.Set("c");
      copy.Run(context);
      Assert.Equal(42, context.Outputs.Get("c"));
    }

    [Fact]
    public void StorageSiteThemeRoundTripsThroughJson()
    {
      var theme = new Rhino.Runtime.Code.Storage.StorageSiteTheme { Appearance = Rhino.Runtime.Code.Display.Appearance.Dark };

      var read = JsonStream.Read<Rhino.Runtime.Code.Storage.StorageSiteTheme>(JsonStream.Write(theme));

      Assert.Equal(Rhino.Runtime.Code.Display.Appearance.Dark, read.Appearance);
    }

    [Fact]
    public void ScriptLibraryRoundTripsThroughJsonAndListsItsScripts()
    {
      // The "N" Guid gives a new folder on each run, so no earlier files leak into the library.
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-library-" + Guid.NewGuid().ToString("N"))).FullName;
      File.WriteAllText(Path.Combine(dir, "double.cs"), "// #! csharp\nc = a * 2;\n");
      // A folder on disk gives the file site's directory library.
      var library = Assert.IsType<DirectoryLibraryMutable>(new ConsoleFileStorageSite().Query(new Uri(dir), LanguageSpec.Any));

      var read = JsonStream.Read<DirectoryLibraryMutable>(JsonStream.Write(library));

      Assert.Equal(library.Base, read.Base);
      // The library read back lists exactly one code, whose local path is the file written above.
      var entry = Assert.Single(read.GetCodes());
      Assert.Equal(Path.Combine(dir, "double.cs"), entry.Uri.LocalPath);
    }

    [Fact]
    public void ScriptProjectFileKeepsItsIdentityAndCodes()
    {
      // The host loads the script runtime's plug-in at its start: it registers the project server.
      new Host.CommandRegistry().LoadAssembly(typeof(Rhino3DPlugIn).Assembly, TextWriter.Null);
      // A fresh folder for the project file and its one script.
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-project-" + Guid.NewGuid().ToString("N"))).FullName;
      File.WriteAllText(Path.Combine(dir, "AddPoint.cs"), "// #! csharp\n");
      var project = new Rhino3DProject(new Rhino.Runtime.Code.Platform.Host("Rhino3D", new Version(8, 11)), Guid.NewGuid(), new Rhino3DProjectSettings(Rhino3DProject.CreateBuildTarget(8)));
      project.Identity.Name = "Points";
      project.Add(new Rhino3DCommand(Rhino3DCommandKind.Normal, new Uri(Path.Combine(dir, "AddPoint.cs"))));
      var file = Path.Combine(dir, "Points.rhproj");
      // Stores the project to Points.rhproj; a new, empty Rhino3DProject then loads it from the
      // same file.
      project.Store(new FileStorage(file));

      var read = new Rhino3DProject();
      read.Load(new FileStorage(file));

      Assert.Equal(project.Id, read.Id);
      Assert.Equal("Points", read.Identity.Name);
      var command = Assert.Single(read.GetCommands());
      // The command name comes back as "AddPoint", the script file's name without its extension.
      Assert.Equal("AddPoint", command.CommandName);
      Assert.Equal(Path.Combine(dir, "AddPoint.cs"), command.Uri.LocalPath);
    }

    [Fact]
    public void PackageBuildKeepsItsGeneratedTitleAndSlugThroughJson()
    {
      // The title is not set here; it is generated from the host name and version spec, and must
      // come back equal with the whole build.
      var build = new Rhino.Runtime.Code.Projects.ProjectPackageBuild("Rhino3D", new Rhino.Runtime.Code.Platform.HostVersionSpec(8));

      var read = JsonStream.Read<Rhino.Runtime.Code.Projects.ProjectPackageBuild>(JsonStream.Write(build));

      Assert.Equal(build.Title, read.Title);
      Assert.Equal(build, read);
    }
  }
}
