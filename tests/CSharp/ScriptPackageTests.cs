using System;
using System.IO;
using System.Linq;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using NuGet.Packaging;
using NuGet.Versioning;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Xunit;

namespace Tests
{
  [Collection(ScriptRuntime.Collection)]
  public class ScriptPackageTests
  {
    static ScriptPackageTests() => ScriptRuntime.Start();

    /// <summary>
    /// A package source folder on this machine holding one package with one library.
    /// </summary>
    static string MakePackageSource()
    {
      var source = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-nuget-" + Guid.NewGuid().ToString("N"))).FullName;
      var dll = Path.Combine(source, "Greeting.dll");
      var compilation = CSharpCompilation.Create("Greeting",
        new[] { CSharpSyntaxTree.ParseText("namespace Greeting { public static class Greeter { public static string Hello(object name) => \"Hello \" + name; } }") },
        new[] { MetadataReference.CreateFromFile(typeof(object).Assembly.Location) },
        new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary));
      Assert.True(compilation.Emit(dll).Success);

      var builder = new PackageBuilder { Id = "Greeting", Version = NuGetVersion.Parse("1.0.0"), Description = "Greets." };
      builder.Authors.Add("tests");
      builder.Files.Add(new PhysicalPackageFile { SourcePath = dll, TargetPath = "lib/net48/Greeting.dll" });
      using (var stream = File.Create(Path.Combine(source, "Greeting.1.0.0.nupkg")))
        builder.Save(stream);
      File.Delete(dll);
      return source;
    }

    [Fact]
    public void PackageNamedInHeaderIsRestoredFromLocalSource()
    {
      NuGetEnvirons.User.UseOnlineRepository = false;
      NuGetEnvirons.User.SetSearchPaths(new[] { MakePackageSource() });
      NuGetEnvirons.User.RemovePackages(new[] { new PackageSpec("Greeting", "1.0.0") });

      var code = RhinoCode.CreateCode("// #! csharp\n#r \"nuget: Greeting, 1.0.0\"\nusing Greeting;\nc = Greeter.Hello(a);\n");
      code.Inputs.Add("a");
      code.Outputs.Add("c");

      Assert.True(RhinoCode.TryRestorePackages(code));
      var context = new RunContext("test");
      context.Inputs.Set("a", "script");
      context.Outputs.Set("c");
      code.Run(context);

      Assert.Equal("Hello script", context.Outputs.Get("c"));
    }

    [Fact]
    public void PackageNoSourceHoldsFailsTheRestore()
    {
      var paths = NuGetEnvirons.User.SearchPaths.ToArray();
      bool online = NuGetEnvirons.User.UseOnlineRepository;
      try
      {
        NuGetEnvirons.User.UseOnlineRepository = false;
        NuGetEnvirons.User.SetSearchPaths(new[] { MakePackageSource() });

        var code = RhinoCode.CreateCode("// #! csharp\n#r \"nuget: NoSuchPackage, 1.0.0\"\nc = 1;\n");

        Assert.False(RhinoCode.TryRestorePackages(code));
      }
      finally
      {
        NuGetEnvirons.User.UseOnlineRepository = online;
        NuGetEnvirons.User.SetSearchPaths(paths);
      }
    }
  }
}
