/*
 * Runs the draft-angle command with its mode forced to SelectFaces, so the session and final
 * dispatch take the face-selection path.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;


namespace Commands.Commands
{
  public class SelectMeshFacesByDraftAngleCommand : ExtractMeshFacesByDraftAngleCommand
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("SelMeshFacesByDraftAngle"); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Mode = CommandMode.SelectFaces;
      return base.RunCommand(doc, mode);
    }
  }
} 
