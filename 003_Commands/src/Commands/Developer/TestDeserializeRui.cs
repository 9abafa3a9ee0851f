/*
 * Prompts for the path of an RUI file, opens it, and passes its stream to
 * RuiDeserializer.TryGetFromStream together with this command's assembly, which yields an
 * in-memory RUI file object.
 */
using System;
using System.IO;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.UI.Internal.RuiIo;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestDeserializeRui : Command
  {
    public override string EnglishName => "TestDeserializeRui";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var path = string.Empty;
      var rc = RhinoGet.GetString("rui-path", false, ref path);

      // A cancelled or failed prompt skips reading, and the command still returns success.
      if (rc == Result.Success)
      {
        using (var sr = new StreamReader(path))
        {
          var ruiUtilAssembly = typeof(TestDeserializeRui).Assembly;
          RuiDeserializer.TryGetFromStream(RuiFileSource.FromRuiElements, Guid.Empty, sr.BaseStream, path, ruiUtilAssembly, out var ruiFile);
        }

      }
      return Result.Success;
    }
  }
}
