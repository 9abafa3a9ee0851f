/*
 * Checks how script headers bring in outside code: NuGet packages and library paths for C#
 * scripts, and Python requirements fetched from a package index. Every input is made on this
 * machine: a compiled Greeting.dll, a package folder holding it, and an HTTP listener on a free
 * loopback port serving one wheel, so no test needs the network. Some tests restore the user NuGet
 * settings they change in finally blocks, and RunWithIndex does the same for the Python index URL.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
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
    /// A library, Greeting.dll, written into the folder.
    /// </summary>
    static string MakeLibrary(string folder)
    {
      var dll = Path.Combine(folder, "Greeting.dll");
      // Compiles Greeter.Hello against the core library alone, so the assembly needs nothing
      // beyond object and string.
      var compilation = CSharpCompilation.Create("Greeting",
        new[] { CSharpSyntaxTree.ParseText("namespace Greeting { public static class Greeter { public static string Hello(object name) => \"Hello \" + name; } }") },
        new[] { MetadataReference.CreateFromFile(typeof(object).Assembly.Location) },
        new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary));
      // Emit writes the assembly to the path; a failed compilation stops the test here.
      Assert.True(compilation.Emit(dll).Success);
      return dll;
    }

    /// <summary>
    /// A package source folder on this machine holding one package with one library.
    /// </summary>
    static string MakePackageSource()
    {
      var source = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-nuget-" + Guid.NewGuid().ToString("N"))).FullName;
      var dll = MakeLibrary(source);

      var builder = new PackageBuilder { Id = "Greeting", Version = NuGetVersion.Parse("1.0.0"), Description = "Greets." };
      builder.Authors.Add("tests");
      // The library goes under lib/net48 in the package, the folder a restore picks for .NET
      // Framework 4.8.
      builder.Files.Add(new PhysicalPackageFile { SourcePath = dll, TargetPath = "lib/net48/Greeting.dll" });
      using (var stream = File.Create(Path.Combine(source, "Greeting.1.0.0.nupkg")))
        builder.Save(stream);
      // Only the .nupkg remains in the folder, so a script can reach Greeting only by restoring
      // the package.
      File.Delete(dll);
      return source;
    }

    [Fact]
    public void PackageNamedInHeaderIsRestoredFromLocalSource()
    {
      // Offline, the local folder is the only place the package can come from.
      NuGetEnvirons.User.UseOnlineRepository = false;
      NuGetEnvirons.User.SetSearchPaths(new[] { MakePackageSource() });
      // Removing any installed copy first makes the restore really read the package source.
      NuGetEnvirons.User.RemovePackages(new[] { new PackageSpec("Greeting", "1.0.0") });

      var code = RhinoCode.CreateCode("// #! csharp\n#r \"nuget: Greeting, 1.0.0\"\nusing Greeting;\nc = Greeter.Hello(a);\n");
      code.Inputs.Add("a");
      code.Outputs.Add("c");

      // Restoring must succeed before the run, since "using Greeting" needs the restored library.
      Assert.True(RhinoCode.TryRestorePackages(code));
      var context = new RunContext("test");
      context.Inputs.Set("a", "script");
      context.Outputs.Set("c");
      code.Run(context);

      Assert.Equal("Hello script", context.Outputs.Get("c"));
    }

    [Fact]
    public void LibraryNamedByPathInHeaderIsReferenced()
    {
      var dll = MakeLibrary(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-lib-" + Guid.NewGuid().ToString("N"))).FullName);
      // The header names the assembly by its full path.
      var code = RhinoCode.CreateCode($"// #! csharp\n#r \"{dll}\"\nusing Greeting;\nc = Greeter.Hello(a);\n");
      code.Inputs.Add("a");
      code.Outputs.Add("c");
      var context = new RunContext("test");
      context.Inputs.Set("a", "library");
      context.Outputs.Set("c");

      code.Run(context);

      Assert.Equal("Hello library", context.Outputs.Get("c"));
    }

    [Fact]
    public void LoadedLibraryNamedWithoutExtensionIsReferenced()
    {
      // The library is loaded in this process; the script names it as a loaded one is named.
      var loaded = typeof(System.Xml.Linq.XElement).Assembly.GetName().Name;
      // Names System.Xml.Linq by its assembly name without an extension, resolved from assemblies
      // loaded in the process.
      var code = RhinoCode.CreateCode($"// #! csharp\n#r \"{loaded}\"\nusing System.Xml.Linq;\nc = new XElement(\"a\", a).ToString();\n");
      code.Inputs.Add("a");
      code.Outputs.Add("c");
      var context = new RunContext("test");
      context.Inputs.Set("a", "xml");
      context.Outputs.Set("c");

      code.Run(context);

      // XElement("a", "xml").ToString() renders "<a>xml</a>".
      Assert.Equal("<a>xml</a>", context.Outputs.Get("c"));
    }

    [Fact]
    public void PackageNoSourceHoldsFailsTheRestore()
    {
      // The settings are saved so finally can put them back even when an assert fails.
      var paths = NuGetEnvirons.User.SearchPaths.ToArray();
      bool online = NuGetEnvirons.User.UseOnlineRepository;
      try
      {
        NuGetEnvirons.User.UseOnlineRepository = false;
        NuGetEnvirons.User.SetSearchPaths(new[] { MakePackageSource() });

        var code = RhinoCode.CreateCode("// #! csharp\n#r \"nuget: NoSuchPackage, 1.0.0\"\nc = 1;\n");

        // The source holds only Greeting, so restoring NoSuchPackage reports false.
        Assert.False(RhinoCode.TryRestorePackages(code));
      }
      finally
      {
        NuGetEnvirons.User.UseOnlineRepository = online;
        NuGetEnvirons.User.SetSearchPaths(paths);
      }
    }

    /// <summary>
    /// A port on this machine that nothing listens at.
    /// </summary>
    static int FreePort()
    {
      // Port 0 asks the system for any free port; the listener is stopped at once, so nothing is
      // listening on the returned port.
      var listener = new TcpListener(IPAddress.Loopback, 0);
      listener.Start();
      int port = ((IPEndPoint)listener.LocalEndpoint).Port;
      listener.Stop();
      return port;
    }

    /// <summary>
    /// Runs a Python 3 script with a requirement, its packages asked of the index at indexUrl.
    /// </summary>
    static RunContext RunWithIndex(string indexUrl, string text)
    {
      var index = PythonEnvirons.User.IndexUrl;
      try
      {
        // The requirement is resolved during Run, so the index URL must be set before it; finally
        // puts back the user's URL even when Run throws.
        PythonEnvirons.User.IndexUrl = indexUrl;
        var code = RhinoCode.CreateCode(text);
        code.Outputs.Add("c");
        var context = new RunContext("test");
        context.Outputs.Set("c");
        code.Run(context);
        return context;
      }
      finally
      {
        PythonEnvirons.User.IndexUrl = index;
      }
    }

    [Fact]
    public void PythonRequirementIsInstalledFromTheIndex()
    {
      // A package index on this machine serving one pure Python wheel.
      var wheel = new MemoryStream();
      // leaveOpen keeps the MemoryStream usable after the archive is closed, which writes the
      // zip's directory, so ToArray later reads the finished wheel.
      using (var zip = new ZipArchive(wheel, ZipArchiveMode.Create, true))
      {
        using (var w = new StreamWriter(zip.CreateEntry("greeting/__init__.py").Open()))
          w.Write("def hello(name): return 'Hello ' + name\n");
        using (var w = new StreamWriter(zip.CreateEntry("greeting-1.0.dist-info/METADATA").Open()))
          w.Write("Metadata-Version: 2.1\nName: greeting\nVersion: 1.0\n");
      }
      // Any installed greeting is removed so the run must install it from this index.
      PythonEnvirons.User.RemovePackages(new[] { new PythonPackageSpec("greeting") });
      int port = FreePort();
      using (var server = new HttpListener())
      {
        server.Prefixes.Add($"http://127.0.0.1:{port}/");
        server.Start();
        // Serves requests on a background task while the listener runs: the index page for
        // greeting lists one wheel by a relative link, the wheel is served from beside it, and
        // every other path gets an empty 404.
        Task.Run(() =>
        {
          while (server.IsListening)
          {
            var request = server.GetContext();
            var body = request.Request.Url.AbsolutePath == "/simple/greeting/" ? Encoding.UTF8.GetBytes("<a href=\"greeting-1.0-py3-none-any.whl\">greeting-1.0-py3-none-any.whl</a>")
              : request.Request.Url.AbsolutePath == "/simple/greeting/greeting-1.0-py3-none-any.whl" ? wheel.ToArray() : null;
            request.Response.StatusCode = body is null ? 404 : 200;
            // Close with false writes the body and ends the response synchronously.
            request.Response.Close(body ?? new byte[0], false);
          }
        });

        var context = RunWithIndex($"http://127.0.0.1:{port}/simple/", "#! python 3\n# r: greeting==1.0\nimport greeting\nc = greeting.hello('script')\n");

        Assert.Equal("Hello script", context.Outputs.Get("c"));
        // The installed package is recorded under the requirement's name and version.
        Assert.True(PythonEnvirons.User.Contains(new PythonPackageSpec("greeting==1.0")));
        // A package the index does not hold fails the run, naming it.
        var missing = Assert.ThrowsAny<Exception>(() => RunWithIndex($"http://127.0.0.1:{port}/simple/", "#! python 3\n# r: nosuchpackage\nc = 1\n"));
        // The index page for nosuchpackage is a 404 here, and the error message names the package.
        Assert.Contains("Package nosuchpackage was not found", missing.Message);
      }
    }

    [Fact]
    public void PythonRequirementNoIndexReachesFailsTheRunNamingIt()
    {
      // Nothing listens at the index's address: the request is refused at once.
      var error = Assert.ThrowsAny<Exception>(() => RunWithIndex($"http://127.0.0.1:{FreePort()}/simple/", "#! python 3\n# r: nosuchpackage==1.0\nc = 1\n"));

      // The message names the requirement with its version and says the index could not supply it.
      Assert.StartsWith("Package nosuchpackage==1.0", error.Message);
      Assert.Contains("could not be fetched from the package index", error.Message);
    }

    [Fact]
    public void AnyPrereleaseSpecMatchesAPrereleaseAndSpecsKeepTheirLabel()
    {
      // A "-*" prerelease wildcard matches any prerelease label of 1.2.3, such as beta.
      Assert.True(new PackageSpec("Greeting==1.2.3-*").Matches(new PackageSpec("Greeting==1.2.3-beta")));
      // The missing patch becomes a wildcard while the "rc" label is kept.
      Assert.Equal("1.2.*-rc", new PackageVersionSpec("1.2-rc").ToString());
    }

    [Fact]
    public void PackagesNamedInHeaderAreQueriedWithoutAPathResolver()
    {
      var code = RhinoCode.CreateCode("// #! csharp\n#r \"nuget: Greeting, 1.0.0\"\nint x = 1;\n");

      // Even without base-path resolution the header's package is found: one entry.
      var packages = code.QueryPackages(new BuildOptions { PreferBasePathResolution = false });

      Assert.Single(packages.GetEntries());
    }
  }
}
