/*
 * A test command that feeds two fixed lists of package folder paths to
 * HostUtils.AddSearchPathsWithoutDuplicatePackages and prints whatever list results.
 */
namespace Commands.Commands.Developer
{
  using System.Collections.Generic;
  using System.Linq;
  using Rhino;
  using Rhino.Commands;
  using Rhino.Input;
  using Rhino.Input.Custom;
  using Rhino.Geometry;
  using Rhino.DocObjects;
  using Rhino.Runtime;
  using System.ComponentModel.Design;
  using System.IO;

  [CommandStyle(Style.TestCommand)]
  public class TestMergeSearchPaths : Command
  {
    public override string EnglishName => "TestMergeSearchPaths";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var currentItems = new List<string> {
        "/Users/sampleuser/Library/Application Support/TelteRa/Rhinoceros/packages/8.0/abc/1.0.0",
        "/Users/sampleuser/Library/Application Support/TelteRa/Rhinoceros/packages/8.0/def/1.0.0/net8.0"
      };
      // The new paths cover a package not yet present, a higher version of an existing package,
      // another target subfolder of an existing version, and a target subfolder under that higher
      // version.
      var newItems = new List<string> {
        "/Users/sampleuser/Library/Application Support/TelteRa/Rhinoceros/packages/8.0/ghi/1.0.0",
        "/Users/sampleuser/Library/Application Support/TelteRa/Rhinoceros/packages/8.0/abc/1.1.0",
        "/Users/sampleuser/Library/Application Support/TelteRa/Rhinoceros/packages/8.0/def/1.0.0/net48",
        "/Users/sampleuser/Library/Application Support/TelteRa/Rhinoceros/packages/8.0/abc/1.1.0/net8.0"};

      // The current list is passed by ref, so the printed list is the one the call leaves behind;
      // the new paths are wrapped as DirectoryInfo objects.
      HostUtils.AddSearchPathsWithoutDuplicatePackages(ref currentItems, newItems.Select(x => new DirectoryInfo(x)));

      foreach (var searchPath in currentItems)
      {
        RhinoApp.WriteLine(searchPath);
      }

      return Rhino.Commands.Result.Success;
    }
  }
}
