/*
 * Sets the inherited Mode to Collapse before running the base area command, so its dialog and
 * final action collapse the matching faces.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands
{
  public class CollapseMeshFacesByAreaCommand : ExtractMeshFacesByAreaCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("CollapseMeshFacesByArea");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Mode = CommandMode.Collapse;
      return base.RunCommand(doc, mode);
    }
  }
}
