/*
 * Hidden command that prints the mouse cursor location to the command line.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using System;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestNativeApis : Rhino.Commands.Command
  {
    public override string EnglishName => nameof(TestNativeApis);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      try
      {
        var pt = Rhino.UI.MouseCursor.Location;
        RhinoApp.WriteLine($"MouseCursor.Location: {pt}");
      }
      catch (Exception ex)
      {
        RhinoApp.WriteLine($"Error: {ex}");
        throw;
      }

      return Result.Success;
    }
  }
}
