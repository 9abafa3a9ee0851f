/*
 * Runs a hidden interactive command that joins the ends of two picked curves with a pair of arcs
 * built by CreateBiArc. After both curves are chosen, a GetArcBlendRatio holds the blend state and
 * a GetArcBlendPoint shows three handles: the start, the end and a ratio point between them. Each
 * pass of the loop rebuilds the options and preview arcs from the current ratio and
 * radius-difference settings, then lets the user move a handle or change an option. Pressing Enter
 * adds the result and optionally trims and joins the source curves; the Trim and Join choices are
 * stored in Settings.
 */
using System;

namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestMArcBlend : Rhino.Commands.Command
  {
    /// <summary>
    /// Kept on the command object, so the last radius difference is reused by later runs; it is
    /// created once with a starting value of 0.0.
    /// </summary>
    Rhino.Input.Custom.OptionDouble m_RadiusDifference;

    public override string EnglishName => "TestMArcBlend";
    /// 
    /// Called when the user executes a command by name. This is also
    /// the function that is called when the command is script-run.
    /// 
    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var rc = Rhino.Commands.Result.Failure;

      // Both toggles default to No the first time and are written back when the command reaches
      // its end.
      bool bJoin = Settings.GetBool("Join", false);
      bool bTrim = Settings.GetBool("Trim", false);
      Rhino.Input.Custom.OptionToggle join = new Rhino.Input.Custom.OptionToggle(bJoin, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 563), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 564));
      Rhino.Input.Custom.OptionToggle trim = new Rhino.Input.Custom.OptionToggle(bTrim, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 565), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 566));

      if (m_RadiusDifference == null)
        m_RadiusDifference = new Rhino.Input.Custom.OptionDouble(0.0);

      //Prompt the user to pick a first curve
      Rhino.Input.Custom.GetObject go = new Rhino.Input.Custom.GetObject();
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
      go.OneByOnePostSelect = true;
      go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select first curve near end", 547));
      go.Get();
      if (go.Result() != Rhino.Input.GetResult.Object)
        return go.CommandResult();
      Rhino.DocObjects.ObjRef or0 = go.Object(0);
      if (or0.Object() == null)
        return Rhino.Commands.Result.Failure;
      or0.Object().Select(false, false);

      //Prompt the user to pick a second curve
      Rhino.Input.Custom.GetObject go2 = new Rhino.Input.Custom.GetObject();
      go2.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
      go2.OneByOnePostSelect = true;
      go2.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select second curve near end", 549));
      go2.Get();
      if (go2.Result() != Rhino.Input.GetResult.Object)
      {
        // Leaving after the first pick still clears that pick's selection and redraws before
        // returning the picker's result.
        or0.Object().Select(false, true);
        doc.Views.Redraw();
        return go2.CommandResult();
      }
      Rhino.DocObjects.ObjRef or1 = go2.Object(0);
      if (or1.Object() == null)
        return Rhino.Commands.Result.Failure;

      double t0_01, t1_01;
      // CurveParameter gives the picked curve and the parameter at the pick; if it fails, the
      // whole curve is used with its domain start.
      Rhino.Geometry.Curve crv0 = or0.CurveParameter(out t0_01);
      if (crv0 == null)
      {
        crv0 = or0.Curve();
        if (crv0 != null)
          t0_01 = crv0.Domain.Min;
      }

      Rhino.Geometry.Curve crv1 = or1.CurveParameter(out t1_01);
      if (crv1 == null)
      {
        crv1 = or1.Curve();
        if (crv1 != null)
          t1_01 = crv1.Domain.Min;
      }

      if (crv0 == null || crv1 == null)
      {
        or0.Object().Select(false, true);
        doc.Views.Redraw();
        return Rhino.Commands.Result.Failure;
      }
      // A ratio of 1 puts the third handle halfway, at pts[0] + (pts[1] - pts[0]) * 1/2; a ratio
      // of 3 would put it three quarters along.
      double dRadiusRatio = 1.0;
      bool bAutomaticRadiusRatio = false;
      GetArcBlendRatio arc = new GetArcBlendRatio(or0, or1);

      var pts = new Rhino.Collections.Point3dList();
      pts.Add(arc.Point0);
      pts.Add(arc.Point1);
      pts.Add(pts[0] + (pts[1] - pts[0]) * (dRadiusRatio / (1.0 + dRadiusRatio)));

      GetArcBlendPoint gp_pt = new GetArcBlendPoint(pts);
      gp_pt.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select arc blend point to adjust. Press Enter when done", 550));
      gp_pt.AcceptNothing(true);
      gp_pt.SetCursor(Rhino.UI.CursorStyle.Default);
      gp_pt.ConstrainToTargetPlane();
      gp_pt.PermitObjectSnap(false);

      // Options are cleared and re-added on every pass because the set shown depends on state:
      // whether there are two solutions, whether the ratio is automatic, and whether Trim is on.
      for (; ; )
      {
        gp_pt.ClearCommandOptions();
        int other_soln_option = -1;
        if (arc.HasTwoSolutions(dRadiusRatio))
        {
          other_soln_option = gp_pt.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("AlternateSolution", 557));
        }
        int rdiff_option;
        // In manual mode RadiusDifference is a plain option that opens a number prompt; in
        // automatic mode it is edited in place as a number option.
        if (!bAutomaticRadiusRatio)
          rdiff_option = gp_pt.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("RadiusDifference", 558));
        else
          rdiff_option = gp_pt.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("RadiusDifference", 559), ref m_RadiusDifference);

        gp_pt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Trim", 560), ref trim);
        if (trim.CurrentValue)
          gp_pt.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("Join", 561), ref join);

        // The preview arcs are rebuilt from the current ratio on every pass, so gp_pt always holds
        // arcs for the current settings.
        arc.CreateBiArc(dRadiusRatio, out var arc0, out var arc1);
        gp_pt.Arc0 = arc0;
        gp_pt.Arc1 = arc1;

        if (bAutomaticRadiusRatio)
        {
          // In automatic mode the achieved difference is checked: with a target of 2 and radii 5
          // and 3.5, the gap of 0.5 exceeds SqrtEpsilon and a warning is printed.
          if (Math.Abs(gp_pt.Arc0.Radius - gp_pt.Arc1.Radius - m_RadiusDifference.CurrentValue) > Rhino.RhinoMath.SqrtEpsilon)
            Rhino.RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Unable to achieve requested radius difference.\n", 551));
        }

        // Keeps the ratio handle in step with any ratio set on the previous pass.
        pts[2] = pts[0] + (pts[1] - pts[0]) * (dRadiusRatio / (1.0 + dRadiusRatio));

        gp_pt.Get();
        // Cancel ends with Cancel; any result other than Option or Point leaves the loop with rc
        // still Failure, and only Nothing (Enter) goes on to build curves.
        if (gp_pt.Result() == Rhino.Input.GetResult.Cancel)
        {
          rc = Rhino.Commands.Result.Cancel;
          break;
        }
        else if (gp_pt.Result() == Rhino.Input.GetResult.Option)
        {
          if (other_soln_option == gp_pt.OptionIndex())
            arc.Alternate = !arc.Alternate;
          else if (rdiff_option == gp_pt.OptionIndex())
          {
            // From manual mode the user first enters the target; then Automatic rewrites
            // dRadiusRatio by reference and automatic mode stays on.
            if (!bAutomaticRadiusRatio)
            {
              var gn = new Rhino.Input.Custom.GetNumber();
              gn.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter target radius difference", 552));
              gn.SetDefaultNumber(m_RadiusDifference.CurrentValue);
              var gr2 = gn.Get();
              if (Rhino.Input.GetResult.Number == gr2)
                m_RadiusDifference.CurrentValue = gn.Number();
            }
            arc.Automatic(ref dRadiusRatio, m_RadiusDifference.CurrentValue);
            bAutomaticRadiusRatio = true;
          }
        }
        else if (gp_pt.Result() == Rhino.Input.GetResult.Point)
        {
          // The index of the nearest handle chooses the edit: 0 for the start, 1 for the end, 2
          // for the ratio point.
          int c = gp_pt.FindClosestPoint(gp_pt.View().ActiveViewport, gp_pt.Point());
          arc.ClearConstructionPoints();
          arc.AddConstructionPoint(pts[0]);
          arc.AddConstructionPoint(pts[1]);
          if (c == 2)
          {
            arc.ClearCommandOptions();
            arc.Mode = GetArcBlendRatio.PointsOnCurvesModes.MidPoint;
            var l = new Rhino.Geometry.Line(pts[0], pts[1]);
            arc.Constrain(l);
            arc.AcceptNumber(true, false);
            arc.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Set arc control polygon length ratio. Enter zero or snap to ends to aim for radius difference", 553));
            arc.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("RadiusDifference", 562), ref m_RadiusDifference);

            // The prompt repeats after each option change so the new radius difference reaches arc
            // before the next Get.
            do
            {
              arc.AutoRatio = bAutomaticRadiusRatio;
              arc.RadiusDifference = m_RadiusDifference.CurrentValue;
              arc.Get();
            } while (Rhino.Input.GetResult.Option == arc.Result());
            if (arc.Result() == Rhino.Input.GetResult.Number)
            {
              // Typed ratios are taken as absolute values; one below ZeroTolerance, such as 0,
              // switches to automatic ratio.
              dRadiusRatio = Math.Abs(arc.Number());
              if (dRadiusRatio < Rhino.RhinoMath.ZeroTolerance)
              {
                arc.Automatic(ref dRadiusRatio, m_RadiusDifference.CurrentValue);
                bAutomaticRadiusRatio = true;
              }
              else
                bAutomaticRadiusRatio = false;

            }
            else if (arc.Result() == Rhino.Input.GetResult.Point)
            {
              dRadiusRatio = arc.CalcRatio(arc.Point());
              // Snapping the point onto either end turns automatic ratio on; any other point sets
              // a manual ratio.
              bAutomaticRadiusRatio = (arc.Point() - pts[0]).IsTiny()
                || (arc.Point() - pts[1]).IsTiny();
            }
          }
          else if (c == 0)
          {
            arc.ClearCommandOptions();
            arc.Mode = GetArcBlendRatio.PointsOnCurvesModes.StartPoint;
            arc.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Start point location", 554));
            arc.Constrain(crv0, false);
            arc.Get();
            if (arc.Result() == Rhino.Input.GetResult.Point)
            {
              // When PointOnCurve gives a curve, the start moves to that parameter, the ratio is
              // solved again in automatic mode, and the start handle follows arc.Point0.
              if (arc.PointOnCurve(out var t0_1) != null)
              {
                arc.UpdateStart(t0_1);
                if (bAutomaticRadiusRatio)
                  arc.Automatic(ref dRadiusRatio, m_RadiusDifference.CurrentValue);
                t0_01 = crv0.Domain.NormalizedParameterAt(t0_1);
                pts[0] = arc.Point0;
              }
            }
          }
          else if (c == 1)
          {
            arc.ClearCommandOptions();
            arc.Mode = GetArcBlendRatio.PointsOnCurvesModes.EndPoint;
            arc.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("End point location", 556));
            arc.Constrain(crv1, false);
            arc.Get();
            if (arc.Result() == Rhino.Input.GetResult.Point)
            {
              // Mirrors the start edit, using the second curve and the end handle.
              if (arc.PointOnCurve(out var t1_1) != null)
              {
                arc.UpdateEnd(t1_1);
                if (bAutomaticRadiusRatio)
                  arc.Automatic(ref dRadiusRatio, m_RadiusDifference.CurrentValue);
                t1_01 = crv1.Domain.NormalizedParameterAt(t1_1);
                pts[1] = arc.Point1;
              }
            }
          }
        }
        else
        {
          break;
        }
      }

      // Geometry is added only when the user pressed Enter and CreateBiArc succeeds with the final
      // ratio.
      if (gp_pt.Result() == Rhino.Input.GetResult.Nothing && arc.CreateBiArc(dRadiusRatio, out var a0, out var a1))
      {
        Rhino.Geometry.ArcCurve arcCrv0 = new Rhino.Geometry.ArcCurve(a0);
        Rhino.Geometry.ArcCurve arcCrv1 = new Rhino.Geometry.ArcCurve(a1);

        bool bReplaceCrv0 = false;
        bool bReplaceCrv1 = false;
        Rhino.Geometry.PolyCurve pc = new Rhino.Geometry.PolyCurve();
        var curvature_at_start = 0.0;
        var curvature_at_end = 0.0;
        // With Trim and Join, the trimmed copy of the first curve goes before the arcs and is
        // reversed when Rev0 is set; its curvature at its end is kept for the simplify test below.
        if (trim.CurrentValue && join.CurrentValue && arc.Curve0Copy != null)
        {
          if (arc.Rev0)
            arc.Curve0Copy.Reverse();
          curvature_at_start = arc.Curve0Copy.CurvatureAt(arc.Curve0Copy.Domain.Max).Length;
          pc.Append(arc.Curve0Copy);
          // Reference objects are not marked for deletion.
          bReplaceCrv0 = !or0.Object().IsReference;
        }
        pc.Append(arcCrv0);
        pc.Append(arcCrv1);
        if (trim.CurrentValue && join.CurrentValue && arc.Curve1Copy != null)
        {
          if (arc.Rev1)
            arc.Curve1Copy.Reverse();
          curvature_at_end = arc.Curve1Copy.CurvatureAt(arc.Curve1Copy.Domain.Min).Length;
          pc.Append(arc.Curve1Copy);
          // The second curve is not marked when both picks are the same object, so that object is
          // not deleted twice.
          bReplaceCrv1 = !or1.Object().IsReference && or0.Object() != or1.Object();
        }


        // Don't join if check in CurvatureAtStart failed
        Rhino.Geometry.Curve outcrv = null;
        // The joined result is simplified only when an arc radius matches the curvature where it
        // meets the curve within SqrtEpsilon; otherwise the polycurve is added as it is.
        if ((curvature_at_start > 0 && Math.Abs(a0.Radius - 1.0 / curvature_at_start) < Rhino.RhinoMath.SqrtEpsilon)
          || (curvature_at_end > 0 && Math.Abs(a1.Radius - 1.0 / curvature_at_end) < Rhino.RhinoMath.SqrtEpsilon))
        {
          // E.g. a curvature of 0.5 at the joint means radius 2, so an arc of radius 2 qualifies;
          // if Simplify returns null, the add below falls back to pc.
          outcrv = pc.Simplify(Rhino.Geometry.CurveSimplifyOptions.All, Rhino.RhinoMath.SqrtEpsilon, Rhino.RhinoMath.SqrtEpsilon);
        }
        // Trim without Join swaps each editable source curve for its trimmed copy, but only when
        // the copy's domain differs from the original's.
        if (trim.CurrentValue && !join.CurrentValue)
        {
          if (!or0.Object().IsReference && arc.Curve0Copy != null && arc.Curve0Copy.Domain != crv0.Domain)
          {
            doc.Objects.Replace(or0, arc.Curve0Copy);
            t0_01 = arc.Rev0 ? 0.0 : 1.0;
          }
          if (!or1.Object().IsReference && arc.Curve1Copy != null && arc.Curve1Copy.Domain != crv1.Domain)
          {
            doc.Objects.Replace(or1, arc.Curve1Copy);
            t1_01 = arc.Rev1 ? 1.0 : 0.0;
          }
        }

        // The simplified curve is used when there is one, otherwise the polycurve; originals
        // marked above are deleted quietly only after the new curve is added.
        doc.Objects.Add(outcrv ?? pc);
        rc = Rhino.Commands.Result.Success;
        if (bReplaceCrv0)
          doc.Objects.Delete(or0, true);
        if (bReplaceCrv1)
          doc.Objects.Delete(or1, true);
      }
      // Whatever the outcome of the loop, the first curve is deselected and the views are redrawn
      // before the toggles are saved.
      or0.Object().Select(false, true);
      doc.Views.Redraw();

      Settings.SetBool("Trim", trim.CurrentValue);
      Settings.SetBool("Join", join.CurrentValue);

      return rc;
    }
  }
}
