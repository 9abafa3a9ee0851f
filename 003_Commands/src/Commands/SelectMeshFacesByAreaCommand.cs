/*
 * Sets the inherited Mode to SelectFaces before running the base area command, so the matching
 * faces end up selected.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands
{
  public class SelectMeshFacesByAreaCommand : ExtractMeshFacesByAreaCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("SelMeshFacesByArea");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Mode = CommandMode.SelectFaces;
      return base.RunCommand(doc, mode);
    }
  }
}
