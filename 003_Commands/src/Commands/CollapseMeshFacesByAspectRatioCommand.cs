/*
 * Runs the aspect-ratio face command with its mode forced to Collapse, so the shared session and
 * final dispatch end in collapsing the matching faces.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class CollapseMeshFacesByAspectRatioCommand : ExtractMeshFacesByAspectRatioCommand
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("CollapseMeshFacesByAspectRatio"); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Mode = CommandMode.Collapse;
      return base.RunCommand(doc, mode);
    }
  }
} 
