/*
 * A Rhino command that fits new curves to a surface from a picked input curve. PickFitCurveStuff
 * gathers the brep, the curve and the options, updating the stored flags by reference, and
 * FitCurve then returns the fitted curves. When DeleteInput is on, the input curve's attributes,
 * grips state and active analysis modes are carried over to each new curve before the input is
 * deleted. The four option flags are written back to settings only on the success path.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Display;

namespace Commands.Commands
{
  public class FitCurveToSurfaceCommand : Rhino.Commands.Command
  {
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("FitCurveToSurface");
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Brep brep = null;
      Curve crvToMatch;
      bool deleteInputCurve = Settings.GetBool("DeleteInput", false);
      bool bMidPoints = Settings.GetBool("Midpoints", false);
      bool bfitUsingBezier = Settings.GetBool("Bezier", false);
      bool bTolerance = Settings.GetBool("FitType", true);
      double toleranceVal = 0;
      double[] parameter = new double[] { };
      Vector3d vDirection;
      bool bReverseDirection = false;
      bool bSmoothGlobal = false;
      ObjRef objRef;
      int borderId;
      bool bFindSides;
      var result = SurfaceRefittingCommandHelpers.PickFitCurveStuff(
        doc, out brep, out crvToMatch, out objRef, out vDirection, out borderId,
        ref parameter, ref bfitUsingBezier, ref bReverseDirection, 
        ref bSmoothGlobal, ref deleteInputCurve, ref bTolerance, ref bMidPoints, out bFindSides);
      if (result != Result.Success)
        return result;
      
      double rms = 0;
      Curve crvOut;
      Curve crvInfo;
      var crvs = SurfaceRefittingCommandHelpers.FitCurve(doc, brep, crvToMatch, vDirection, bFindSides, borderId, parameter, bfitUsingBezier, bSmoothGlobal, null, out toleranceVal, out crvOut, out crvInfo, ref rms);
      // An empty result counts as failure: a message is printed, nothing is added or deleted, and
      // Result.Nothing is returned.
      if (crvs.Length == 0)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Command failed.", 4122));
        return Result.Nothing;
      }

      ObjectAttributes oa = null;
      var gripsOn = false;
      VisualAnalysisMode[] visualAnalysisModes = null;
      // Attributes, grips and analysis modes are read before Delete removes the object.
      // ColorSource is switched to the layer so the new curves take the layer color.
      if (deleteInputCurve && objRef != null)
      {
        var inputCurveRhObj = objRef.Object();
        oa = inputCurveRhObj.Attributes;
        oa.ColorSource = ObjectColorSource.ColorFromLayer;
        gripsOn = inputCurveRhObj.GripsOn;
        visualAnalysisModes = inputCurveRhObj.GetActiveVisualAnalysisModes();
        doc.Objects.Delete(inputCurveRhObj);
      }

      for (int i = 0; i < crvs.Length; i++)
      {
        // Every curve gets the same oa; it stays null, with gripsOn false and no analysis modes,
        // when the input is kept.
        var crvGuid = doc.Objects.Add(crvs[i], oa);
        var newCrvRef = doc.Objects.FindId(crvGuid);
        if (newCrvRef != null)
        {
          if (gripsOn)
            newCrvRef.GripsOn = gripsOn;
          if (visualAnalysisModes != null)
          {
            foreach (var analysisMode in visualAnalysisModes)
            {
              newCrvRef.EnableVisualAnalysisMode(analysisMode, true);
            }
          }
        }
      }

      Settings.SetBool("DeleteInput", deleteInputCurve);
      Settings.SetBool("Midpoints", bMidPoints);
      Settings.SetBool("Bezier", bfitUsingBezier);
      Settings.SetBool("FitType", bTolerance);
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
