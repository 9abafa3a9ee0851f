/*
 * Imports the files found in a directory typed by the user into the active document. It uses STL
 * read options that weld meshes, keep disjoint pieces together and name each object after its
 * file.
 */
using Rhino;
using Rhino.Commands;
using Rhino.FileIO;
using Rhino.Input;
using Rhino.Input.Custom;
using System;
using System.IO;
using System.Linq;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestImportStlFolder : Command
  {
    public TestImportStlFolder()
    {
      TheCommand = this;
    }

    ///<summary>The only instance of the TestImportStlFolder command.</summary>
    public static TestImportStlFolder TheCommand { get; private set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => "TestImportStlFolder";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetString go = new GetString();
      go.SetCommandPromptDefault("Enter directory name");
      var res = go.Get();
      if (res != GetResult.String)
        return Result.Cancel;
      // A relative name is resolved against the process's current directory. A missing directory
      // returns Failure.
      var dir = new DirectoryInfo(go.StringResult());
      if (!dir.Exists)
        return Result.Failure;

      var opts = new FileStlReadOptions();
      opts.SplitDisjointMeshes = false;
      opts.Weld = true;
      opts.UseFileNameAsObjectName = true;

      // GetFiles is not recursive and has no extension filter, so every file directly in the
      // folder is passed to Import.
      var files = dir.GetFiles();
      foreach (var file in files)
      {
        if(file.Exists)
          doc.Import(file.FullName, opts.ToDictionary());
      }

      return Result.Success;
    }

  }
}
