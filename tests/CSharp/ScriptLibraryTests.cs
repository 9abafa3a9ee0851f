/*
 * Builds a temporary folder with one script at its root and one in a subfolder, asks the runtime's
 * storage sites for a library over that folder, and checks that codes are listed from every level
 * and per subfolder. The root script is then made into code, given input a and output c, and run:
 * with a = 7 it sets c to 49.
 */
using System;
using System.IO;
using System.Linq;
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Languages.Roslyn;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Storage.Local;
using Xunit;

namespace Tests
{
  [Collection(ScriptRuntime.Collection)]
  public class ScriptLibraryTests
  {
    static ScriptLibraryTests() => ScriptRuntime.Start();

    [Fact]
    public void FolderLibraryListsAndLoadsScripts()
    {
      var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "rhinocode-lib-" + Guid.NewGuid().ToString("N")));
      File.WriteAllText(Path.Combine(dir.FullName, "square.cs"), "// #! csharp\nc = a * a;\n");
      Directory.CreateDirectory(Path.Combine(dir.FullName, "more"));
      File.WriteAllText(Path.Combine(dir.FullName, "more", "half.cs"), "// #! csharp\nc = a / 2;\n");

      // The trailing slash makes the Uri name the folder itself; LanguageSpec.Any keeps scripts of
      // every language.
      Assert.True(RhinoCode.StorageSites.TryQuerySites(new Uri(dir.FullName + "/"), LanguageSpec.Any, out IStorageSiteLibrary library));

      Assert.Equal(new[] { "half.cs", "square.cs" }, library.GetCodes().Select(c => c.Title).OrderBy(t => t));
      var folder = Assert.Single(library.GetPaths(), p => p.Uri.OriginalString.TrimEnd('/').EndsWith("more"));
      Assert.Equal("half.cs", Assert.Single(library.GetCodes(folder)).Title);

      var entry = (StorageEntry)library.GetCodes().First(c => c.Title == "square.cs");
      var code = entry.CreateCode();
      code.Inputs.Add("a");
      code.Outputs.Add("c");
      var context = new RunContext("test");
      context.Inputs.Set("a", 7);
      context.Outputs.Set("c");
      code.Run(context);
      Assert.Equal(49, context.Outputs.Get("c"));
    }
  }
}
