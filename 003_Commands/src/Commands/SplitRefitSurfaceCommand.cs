/*
 * A Rhino command that runs the SplitRefitSrf helper on a picked brep and curve and adds its two
 * groups of results to the document. PickSplitRefitSurfaceStuff collects the inputs and options
 * and loads the deviation dialog settings. SplitRefitSrf fills the outputs and deviations, and a
 * return of zero or less means failure. One group is breOut, or the split2Match surfaces when it
 * is null; the other is breCap, or the split2Open surfaces. Every added object shares the match
 * object's attributes, the picked grips state and the analysis modes. Options are saved only after
 * success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Display;
namespace Commands.Commands
{
  public class SplitRefitSurfaceCommand : Rhino.Commands.Command
  {
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("SplitRefitSurface");
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Brep brep = null;
      Curve crvToMatch;
      bool deleteInputCurve = Settings.GetBool("DeleteInput", false);
      bool bTolerance = Settings.GetBool("FitType", true);
      bool bMidPoints = Settings.GetBool("Midpoints", false);
      bool bfitUsingBezier = Settings.GetBool("Bezier", false);
      bool bSmoothAdjacent = Settings.GetBool("MeetCurve", false);
      bool deviationDisplayEnabled = SurfaceRefittingCommandHelpers.DeviationDisplayEnabled;
      bool showDeviation = 
        deviationDisplayEnabled && Settings.GetBool("ShowDeviation", true);
      var analysis = DeviationAnalysis.Load(Settings, doc.ModelAbsoluteTolerance,
        mode == RunMode.Interactive && deviationDisplayEnabled);
      var display = DeviationDisplay.Create(Settings);
      double[] parameter = new double[]{};
      Vector3d vDirection;
      bool bReverseDirection = false;
      ObjRef objMatch;
      ObjRef objSplit;
      int borderId;
      bool bFindSides;
      // The picking step updates the option flags by reference and reports bFindSides and gripsOn
      // for the later steps.
      var result = SurfaceRefittingCommandHelpers.PickSplitRefitSurfaceStuff(
        doc, out brep, out crvToMatch, out objSplit, out objMatch, out vDirection, out borderId, 
        ref parameter, ref bfitUsingBezier, ref bReverseDirection, ref bSmoothAdjacent, 
        ref deleteInputCurve, ref bTolerance, ref bMidPoints, ref showDeviation,
        analysis, display, mode == RunMode.Interactive && deviationDisplayEnabled ? LocalName : null,
        out bFindSides, out var gripsOn);
      if (result != Result.Success)
        return result;

      double offset;
      double rms = 0;
      // maxOffset starts as NaN and rms as 0; both go to SplitRefitSrf by reference, and rms is
      // printed with the two deviations afterwards.
      double maxOffset = double.NaN;
      Curve crvOut, crvInfoLower;
      Surface[] split2Match;
      Surface[] split2Open;
      Curve[] crvRails; 
      
      Brep breOut;
      Brep breCap;
      
      BrepDeviation matchDeviation;
      BrepDeviation capDeviation;
      // Any return of zero or less is treated as failure, before anything is deleted or added.
      if (SurfaceRefittingCommandHelpers.SplitRefitSrf(
        doc, brep, crvToMatch, vDirection, bFindSides, borderId, parameter, bfitUsingBezier, bSmoothAdjacent, null, out offset, 
        out crvOut, out crvInfoLower, out split2Match, out split2Open, out crvRails, ref rms
        , true, out breOut, out breCap, ref maxOffset, out matchDeviation, out capDeviation,
        analysis.FacePointCount) <= 0)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Command failed", 4123));
        return Result.Nothing;
      }

      SurfaceRefittingCommandHelpers.PrintLargestDeviation(rms, matchDeviation, capDeviation);

      ObjectAttributes oa = null;
      VisualAnalysisMode[] visualAnalysisModes = null;
      // Only the match object is deleted; objSplit stays in the document. The match object's
      // attributes, switched to layer color, are used for every added object.
      if (deleteInputCurve && objMatch != null)
      {
        oa = objMatch.Object().Attributes;
        oa.ColorSource = ObjectColorSource.ColorFromLayer;
        visualAnalysisModes = objMatch.Object().GetActiveVisualAnalysisModes();
        doc.Objects.Delete(objMatch.Object());
      }

      // breOut takes priority; the split2Match surfaces are added only when it is null, each as a
      // separate object.
      if (breOut != null)
      {
        var matchGuid = doc.Objects.Add(breOut, oa);
        var newMatchRef = doc.Objects.FindId(matchGuid);
        if (newMatchRef != null)
        {
          if (gripsOn)
            newMatchRef.GripsOn = gripsOn;
          if (visualAnalysisModes != null)
          {
            foreach (var analysisMode in visualAnalysisModes)
            {
              newMatchRef.EnableVisualAnalysisMode(analysisMode, true);
            }
          }
        }
      }
      else
      {
        for (int i = 0; i < split2Match.Length; i++)
        {
          var matchGuid = doc.Objects.Add(split2Match[i], oa);
          var newMatchRef = doc.Objects.FindId(matchGuid);
          if (newMatchRef != null)
          {
            if (gripsOn)
              newMatchRef.GripsOn = gripsOn;
            if (visualAnalysisModes != null)
            {
              foreach (var analysisMode in visualAnalysisModes)
              {
                newMatchRef.EnableVisualAnalysisMode(analysisMode, true);
              }
            }
          }
        }
      }
      
      // Likewise breCap, when present, replaces the split2Open surfaces.
      if (breCap != null)
      {
        var splitGuid = doc.Objects.Add(breCap, oa);
        var newSplitRef = doc.Objects.FindId(splitGuid);
        if (newSplitRef != null)
        {
          if (gripsOn)
            newSplitRef.GripsOn = gripsOn;
          if (visualAnalysisModes != null)
          {
            foreach (var analysisMode in visualAnalysisModes)
            {
              newSplitRef.EnableVisualAnalysisMode(analysisMode, true);
            }
          }
        }
      }
      else
      {
        for (int i = 0; i < split2Open.Length; i++)
        {
          var splitGuid = doc.Objects.Add(split2Open[i], oa);
          var newSplitRef = doc.Objects.FindId(splitGuid);
          if (newSplitRef != null)
          {
            if (gripsOn)
              newSplitRef.GripsOn = gripsOn;
            if (visualAnalysisModes != null)
            {
              foreach (var analysisMode in visualAnalysisModes)
              {
                newSplitRef.EnableVisualAnalysisMode(analysisMode, true);
              }
            }
          }
        }
      }
      // Five flags, plus ShowDeviation when the feature is enabled, are written back, and only on
      // the success path.
      Settings.SetBool("DeleteInput", deleteInputCurve);
      Settings.SetBool("Midpoints", bMidPoints);
      Settings.SetBool("Bezier", bfitUsingBezier);
      Settings.SetBool("MeetCurve", bSmoothAdjacent);
      Settings.SetBool("FitType", bTolerance);
      if (deviationDisplayEnabled)
        Settings.SetBool("ShowDeviation", showDeviation);
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
