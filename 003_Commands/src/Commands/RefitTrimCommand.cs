/*
 * Two Rhino commands. RefitTrim refits a picked trim edge of a brep face. A hidden test command
 * toggles the static flag that enables the deviation dialog and display shared by RefitTrim and
 * SplitRefitSurface. RefitTrim loads the deviation analysis and display from settings and lets
 * PickFitTrimEdgeStuff collect the edge, face and options. It then calls FitTrim and prints the
 * maximum deviation. The result is added as one brep, or as one brep per face in Bezier mode,
 * taking the input's attributes and analysis modes when the input is deleted.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using System.Collections.Generic;
using Rhino.DocObjects;
using Rhino.Display;

namespace Commands.Commands
{
  public class RefitTrimCommand : Rhino.Commands.Command
  {
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("RefitTrim");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      BrepFace face;
      BrepEdge edge;
      double absTol = doc.ModelAbsoluteTolerance;
      double offset = 0.0;
      bool deleteInputEdge = Settings.GetBool("DeleteInput", true);
      bool bMidPoints = Settings.GetBool("Midpoints", false);
      bool bfitUsingBezier = Settings.GetBool("Bezier", false);
      bool deviationDisplayEnabled = SurfaceRefittingCommandHelpers.DeviationDisplayEnabled;
      // The stored ShowDeviation counts only while the deviation feature is enabled; otherwise it
      // is false whatever was saved.
      bool showDeviation =
        deviationDisplayEnabled && Settings.GetBool("ShowDeviation", true);
      var analysis = DeviationAnalysis.Load(Settings, absTol,
        mode == RunMode.Interactive && deviationDisplayEnabled);
      var display = DeviationDisplay.Create(Settings);
      double[] parameter = new double[] {};
      int borderId;
      var currentLayer = CurrentLayer;

      ObjRef objRef;

      // A dialog name is passed only for an interactive run with the feature on, and null
      // otherwise. The picker also returns the offset, the inner-loop flag and the grips state
      // used below.
      var result = SurfaceRefittingCommandHelpers.PickFitTrimEdgeStuff(doc, out edge, out face, out objRef, 
        out borderId, ref parameter, ref bfitUsingBezier, ref deleteInputEdge, ref bMidPoints, ref showDeviation,
        analysis, display, mode == RunMode.Interactive && deviationDisplayEnabled ? LocalName : null,
        out offset, out var isInnerLoop, out var gripsOn);
      if (result != Result.Success)
        return result;

      // rms starts as NaN and is passed by reference to FitTrim, as is offset.
      double rms = double.NaN;
      var breOut = SurfaceRefittingCommandHelpers.FitTrim(doc, face, edge, isInnerLoop, borderId, parameter, bfitUsingBezier, null, ref offset, ref rms);
      // A null brep from FitTrim is the failure case; nothing is deleted or added.
      if (breOut == null)
      {
        RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Command failed", 4124));
        return Result.Nothing;
      }
      SurfaceRefittingCommandHelpers.PrintMaximumDeviation(face, breOut, absTol, offset, analysis.FacePointCount);
      var breOuts = new List<Brep>();
      // In Bezier mode each face is duplicated into its own brep, so a fit with three faces adds
      // three objects; otherwise the whole brep is added as one.
      if (bfitUsingBezier)
      {
        for (int i = 0; i < breOut.Faces.Count; i++)
          breOuts.Add(breOut.Faces[i].DuplicateFace(false));
      }
      else
      {
        breOuts.Add(breOut);
      }

      ObjectAttributes oa = null;
      VisualAnalysisMode[] visualAnalysisModes = null;
      // The input object's attributes and analysis modes are read before it is deleted. gripsOn
      // comes from the picking step, not from this object.
      if (deleteInputEdge && objRef != null)
      {
        oa = objRef.Object().Attributes;
        oa.ColorSource = ObjectColorSource.ColorFromLayer;
        visualAnalysisModes = objRef.Object().GetActiveVisualAnalysisModes();
        doc.Objects.Delete(objRef.Object());
      }

      foreach (var brepOut in breOuts)
      {
        var guid = doc.Objects.Add(brepOut, oa);
        var newRef = doc.Objects.FindId(guid);
        if (newRef != null)
        {
          if (gripsOn)
            newRef.GripsOn = gripsOn;
          if (visualAnalysisModes != null)
          {
            foreach (var analysisMode in visualAnalysisModes)
            {
              newRef.EnableVisualAnalysisMode(analysisMode, true);
            }
          }
        }
      }

      Settings.SetBool("DeleteInput", deleteInputEdge);
      Settings.SetBool("Midpoints", bMidPoints);
      Settings.SetBool("Bezier", bfitUsingBezier);
      // ShowDeviation is stored only while the feature is enabled, so a run with it off keeps the
      // earlier saved choice.
      if (deviationDisplayEnabled)
        Settings.SetBool("ShowDeviation", showDeviation);
      doc.Views.Redraw();
      return Result.Success;
    }

    bool DeleteInput
    {
      get { return Settings.GetBool("DeleteInput", false); }
      set { Settings.SetBool("DeleteInput", value); }
    }
    bool CurrentLayer
    {
      get { return Settings.GetBool("CurrentLayer", false); }
      set { Settings.SetBool("CurrentLayer", value); }
    }
  }

  /// <summary>
  /// Hidden command that asks Off/On, starting from the current value, and sets the static
  /// DeviationDisplayEnabled flag. A cancelled prompt leaves the flag unchanged.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestRefitTrimDeviationDisplayCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestRefitTrimDeviationDisplay";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var enabled = SurfaceRefittingCommandHelpers.DeviationDisplayEnabled;
      var result = Rhino.Input.RhinoGet.GetBool(
        "RefitTrim and SplitRefitSurface deviation dialog and display", true,
        "Off", "On", ref enabled);
      if (result != Result.Success)
        return result;

      SurfaceRefittingCommandHelpers.DeviationDisplayEnabled = enabled;
      RhinoApp.WriteLine(enabled
        ? "RefitTrim deviation dialog and display are on."
        : "RefitTrim deviation dialog and display are off.");
      return Result.Success;
    }
  }
}
