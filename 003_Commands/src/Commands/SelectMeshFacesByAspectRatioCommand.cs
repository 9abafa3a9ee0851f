/*
 * Sets the inherited Mode to SelectFaces before handing control to the base class RunCommand,
 * under its own command name.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands
{
  public class SelectMeshFacesByAspectRatioCommand : ExtractMeshFacesByAspectRatioCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("SelMeshFacesByAspectRatio");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Mode = CommandMode.SelectFaces;
      return base.RunCommand(doc, mode);
    }
  }
}
