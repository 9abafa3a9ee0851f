/*
 * Imports the material file at a fixed path and assigns it to the layers at indices 1 and 2,
 * mapping a false result to Failure.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class Test76450 : Command
  {
    public override string EnglishName => nameof(Test76450);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      int[] layers = new int[2] { 1, 2 };
      string path = @"C:/Users/sampleuser/Desktop/Things/Aurelia.rmtl";
      // The call returns a bool, so any failure to read the file or to assign the material shows
      // only as Result.Failure, with no message.
      var result = Rhino.Render.RenderMaterial.ImportMaterialAndAssignToLayers(doc, path, layers);
      if (!result) return Result.Failure;
      return Result.Success;
    }
  }
}
