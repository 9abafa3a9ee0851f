/*
 * Lets the user pick one or more meshes, surfaces, polysurfaces or breps, clears the selection and
 * redraws, then passes the picked objects to the analysis display panel to turn on the draft angle
 * analysis mode. Cancelling the pick returns Cancel, and if the panel does not enable the mode the
 * command returns Nothing.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Display;

namespace Commands.Commands
{
  public class DraftAngleAnalysis : Command
  {
    public DraftAngleAnalysis()
    {
      Instance = this;
    }

    ///<summary>The only instance of the DraftAngleAnalysis command.</summary>
    public static DraftAngleAnalysis Instance { get; private set; }

    public override string EnglishName => LOC.COMMANDNAME("DraftAngleAnalysis");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetObject go = new GetObject();
      go.GeometryFilter = ObjectType.Mesh | ObjectType.Surface | ObjectType.PolysrfFilter | ObjectType.Brep;
      go.EnablePressEnterWhenDonePrompt(true);
      go.SetCommandPrompt(Localization.LocalizeString("Select objects for draft angle analysis", 1282));
      // GetMultiple(1, 0) requires at least one object and sets no upper limit.
      go.GetMultiple(1, 0);
      if (go.Result() != GetResult.Object)
        return Result.Cancel;
      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      if (!UI.AnalysisDisplayPanel.EnableAnalysisMode(go.Objects(), VisualAnalysisMode.RhinoDraftAngleAnalysisModeId, true))
        return Result.Nothing;
      return Result.Success;
    }
  }
}
