/*
 * Builds developable surfaces lofted between two picked rail curves as a Rhino command. RunCmdLine
 * picks the rails and orients each from where it was clicked, then fills a DevLoftVM and previews
 * it through the shared DevRulingsConduit singleton. An option loop lets the user change density,
 * untwist, add rulings or toggle curvature, and pressing Enter adds the surfaces with history
 * records. ReplayHistory rebuilds a DevLoftVM from the recorded rails, flips, density and
 * normalized fixed-ruling parameters, then updates the first result. AddRuling either adjusts a
 * fixed ruling near the first pick or adds a new one, with the second pick previewed through
 * GetRulingPoint state that the static MouseMove and DynamicDraw handlers update.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.Input;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.Commands
{
  [System.Runtime.InteropServices.Guid("031aa01e-ee8d-3292-b696-747f7cbefa1d")]
  public class DevLoftCommand : Command
  {
    /// <summary>
    /// History record keys for rails, flips, density and fixed rulings; RunCmdLine writes them and
    /// ReplayHistory reads them back, so both sides must use the same numbers.
    /// </summary>
    private const int c_rail0_curve = 10;
    private const int c_rail1_curve = 11;
    private const int c_rail0_flip = 15;
    private const int c_rail1_flip = 16;
    private const int c_density = 20;
    private const int c_fixed_rulings = 30;

    /// <summary>
    /// Density from the last successful run; any value below 2, including the initial 0, makes
    /// RunCmdLine derive a density from the rails instead.
    /// </summary>
    private int m_ruling_density;
    /// <summary>
    /// Written into every HistoryRecord; ReplayHistory refuses records carrying any other version,
    /// so a change to the stored layout should come with a new number.
    /// </summary>
    private int m_history_version = 20180907;

    public DevLoftCommand()
    {
      // Rhino only creates one instance of each command class defined in a
      // plug-in, so it is safe to store a refence in a static property.
      Instance = this;
    }

    public static DevLoftCommand Instance { get; private set; }


    public override string EnglishName => LOC.COMMANDNAME("DevLoft");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return RunCmdLine(doc);
    }

    public Result RunCmdLine(RhinoDoc doc)
    {
      Result rc = Result.Nothing;
      var vm = new DevLoftVM(doc.RuntimeSerialNumber);
      ObjRef railref0; ObjRef railref1;
      // Cancel or any failed selection is returned as it is, before a DevLoftVM is used.
      rc = PickRails(out railref0, out railref1);
      if (rc != Rhino.Commands.Result.Success)
        return rc;

      double t0, t1;
      // CurveParameter returns the curve together with the parameter at the clicked spot, which
      // decides the rail's direction below.
      var rail0 = railref0.CurveParameter(out t0);
      var rail1 = railref1.CurveParameter(out t1);
      if (rail0 == null || rail1 == null)
        return Rhino.Commands.Result.Failure;
      vm.InputCurve0 = rail0;
      vm.InputCurve1 = rail1;
      // A click past the middle of a rail's domain flips that rail; for domain [0,10], a pick at
      // t=7 is greater than 5, so Flip0 is set.
      vm.Flip0 = t0 > rail0.Domain.Mid;
      vm.Flip1 = t1 > rail1.Domain.Mid;
      if (m_ruling_density < 2)
      {
        // Default density comes from the rail with more control points, using integer division: 12
        // points of order 4 give 12/4+3 = 6.
        int density = vm.Rail0.Points.Count > vm.Rail1.Points.Count ?
          vm.Rail0.Points.Count / vm.Rail0.Order + 3 :
          vm.Rail1.Points.Count / vm.Rail1.Order + 3;
        vm.RulingDensity = density;
      }
      else
        vm.RulingDensity = m_ruling_density;

      // Both the interactive and the scripted command offer the options with the preview.
      GetResult getrc;
      // The conduit is one shared instance, so pointing it at this vm makes the viewport show this
      // run's rulings and surfaces until it is disabled after the loop.
      DevRulingsConduit.Instance.vm = vm;
      DevRulingsConduit.Instance.Enabled = true;
      DevRulingsConduit.Instance.DrawCurvature = curvaturedisplay;
      // Rulings are untwisted before surfaces are rebuilt from them, then the views redraw to show
      // the first preview.
      vm.UntwistRulings();
      vm.ResetSurfaces();
      doc?.Views?.Redraw();

      int density_index = -1, untwist_index = -1, add_index = -1, curvature_index = -1;
      // The lower limit of 2 matches the threshold that marks a stored density as unset.
      var density_option = new OptionInteger(vm.RulingDensity, true, 2);
      var curvature_option = new OptionToggle(curvaturedisplay, LOC.COMMANDOPTIONVALUE("No"), LOC.COMMANDOPTIONVALUE("Yes"));
      // The loop ends on any result other than an option: Enter gives Nothing, Escape gives
      // Cancel, and everything else counts as failure below.
      while (true)
      {
        var gp = new GetOption();
        gp.AcceptNothing(true);
        gp.SetCommandPrompt(LOC.STR("Press Enter to accept."));
        density_index = gp.AddOptionInteger(LOC.COMMANDOPTIONNAME("Density"), ref density_option, LOC.STR("Ruling density"));
        untwist_index = gp.AddOption(LOC.COMMANDOPTIONNAME("Untwist"));
        add_index = gp.AddOption(LOC.COMMANDOPTIONNAME("AddRuling"));
        curvature_index = gp.AddOptionToggle(LOC.COMMANDOPTIONNAME("CurvatureDisplay"), ref curvature_option);
        getrc = gp.Get();
        if (getrc != GetResult.Option)
          break;
        if (density_index == gp.Option().Index)
        {
          // A new density replaces the computed rulings, so they are untwisted again.
          vm.RulingDensity = density_option.CurrentValue;
          vm.UntwistRulings();
        }
        else if (untwist_index == gp.Option().Index)
          vm.UntwistRulings();
        else if (add_index == gp.Option().Index)
          AddRulings(vm);
        else if (curvature_index == gp.Option().Index)
        {
          // curvaturedisplay is static, so the toggle carries over to the next run of the command.
          curvaturedisplay = !curvaturedisplay;
          DevRulingsConduit.Instance.DrawCurvature = curvaturedisplay;
          doc?.Views?.Redraw();
        }
      }
      // The preview is switched off before surfaces are added so it does not draw on top of the
      // real objects.
      DevRulingsConduit.Instance.Enabled = false;

      // Pressing Enter at the option prompt gives Nothing, which goes on to surface creation.
      if (getrc == Rhino.Input.GetResult.Nothing)
      {
        var surfs = vm.Surfaces;
        var scount = surfs.Count();
        if (scount == 0)
        {
          RhinoApp.WriteLine(LOC.STR("Surface creation failed"));
          rc = Rhino.Commands.Result.Failure;
        }
        HistoryRecord history = null;
        for (int si = 0; si < scount; si++)
        {
          // Each surface gets its own record holding the same rails, flips, density and rulings,
          // so each can be replayed from the rail objects.
          history = new HistoryRecord(this, m_history_version);
          history.SetObjRef(c_rail0_curve, railref0);
          history.SetObjRef(c_rail1_curve, railref1);
          history.SetBool(c_rail0_flip, vm.Flip0);
          history.SetBool(c_rail1_flip, vm.Flip1);
          history.SetInt(c_density, vm.RulingDensity);

          var fixed_rulings = vm.FixedRulings;

          var count = fixed_rulings.Count;
          // Fixed rulings are stored as flat pairs of normalized rail parameters (n0, n1, n0, n1,
          // ...); with rail domain [0,10], X=2.5 is stored as 0.25.
          var frulings = new List<double>(2*count);
          var r0 = vm.Rail0.Domain;
          var r1 = vm.Rail1.Domain;
          for (int i = 0; i < count; i++)
          {
            var nt0 = r0.NormalizedParameterAt(fixed_rulings[i].X);
            var nt1 = r1.NormalizedParameterAt(fixed_rulings[i].Y);
            frulings.Add(nt0);
            frulings.Add(nt1);

          }
          history.SetDoubles(c_fixed_rulings, frulings);

          doc.Objects.Add(surfs[si], null, history, false);
        }

      }
      else if (getrc == Rhino.Input.GetResult.Cancel)
        rc = Rhino.Commands.Result.Cancel;
      else
        rc = Rhino.Commands.Result.Failure;

      // Clears the preselected rails so only the new surfaces stand out after the redraw.
      doc?.Objects.UnselectAll();
      doc?.Views?.Redraw();

      // Only a successful run remembers its density as the next default.
      if (rc == Rhino.Commands.Result.Success)
        m_ruling_density = vm.RulingDensity;

      return rc;
    }

    protected override bool ReplayHistory(ReplayHistoryData history)
    {
      if (m_history_version != history.HistoryVersion)
        return false;

      // The view model is bound to the document that owns the history record.
      var vm = new DevLoftVM(history.Document.RuntimeSerialNumber);
      var refrail0 = history.GetRhinoObjRef(c_rail0_curve);
      var refrail1 = history.GetRhinoObjRef(c_rail1_curve);

      if (refrail0 == null || refrail1 == null)
        return false;
      var rail0 = refrail0.Curve();
      var rail1 = refrail1.Curve();

      if (rail0 == null || rail1 == null)
        return false;

      vm.InputCurve0 = rail0;
      vm.InputCurve1 = rail1;

      bool flipped0 = false, flipped1 = false;
      // initial flips
      history.TryGetBool(c_rail0_flip, out flipped0);
      history.TryGetBool(c_rail1_flip, out flipped1);
      vm.Flip0 = flipped0;
      vm.Flip1 = flipped1;

      //density if fixed rulings
      var density = vm.RulingDensity;
      // The density is only replaced when the record holds one; otherwise the vm keeps its own
      // value.
      if (history.TryGetInt(c_density, out density)) 
        vm.RulingDensity = density;

      // fixed rulings
      double[] fixed_params;
      if (history.TryGetDoubles(c_fixed_rulings, out fixed_params))
      {
        var r0 = vm.Rail0.Domain;
        var r1 = vm.Rail1.Domain;
        // Values are read two at a time, and the Length - 1 bound skips an odd trailing value; a
        // length of 4 gives i = 0 and 2.
        for (int i = 0; i < fixed_params.Length - 1; i+=2)
        {
          // ParameterAt maps a normalized value back onto the current domain: 0.25 on [0,20] gives
          // 5.
          var t0 = r0.ParameterAt(fixed_params[i]);
          var t1 = r1.ParameterAt(fixed_params[i+1]);
          vm.AddFixedRuling(t0, t1);
        }
      }

      vm.UntwistRulings();
      vm.ResetSurfaces();
      var surfs = vm.Surfaces;
      var scount = surfs.Count();
      if (scount == 0)
        return false;

      // currently only one surface is supported for replay
      history.Results[0].UpdateToBrep(surfs[0], null);
      return true;
    }


    /// <summary>
    /// Runs AddRuling with the Untwist option on and repeats while it reports a point, returning
    /// the last result.
    /// </summary>
    public static GetResult AddRulings(DevLoftVM vm)
    {
      GetResult rc = Rhino.Input.GetResult.NoResult;
      while (true)
      {
        rc = AddRuling(vm, true);
        if (rc != GetResult.Point)
          break;

        var surfs = vm.Surfaces;
      }
      return rc;
    }
    /// <summary>
    /// Prompts the user to pick the two rail curves
    /// </summary>
    /// <param name="railref0">
    /// User picked object
    /// </param>
    /// <param name="railref1">
    /// User picked object
    /// </param>
    /// <returns></returns>
    public static Rhino.Commands.Result PickRails(out ObjRef railref0, out ObjRef railref1)
    {
      var rc = Rhino.Commands.Result.Nothing;
      // Use getobject command to get the object from the user
      var go = new GetObject();
      // Preselected curves are accepted, and GetMultiple(2, 2) requires exactly two.
      go.EnablePreSelect(true, true);
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve;
      go.SetCommandPrompt(LOC.STR("Select two curves"));
      if (go.GetMultiple(2, 2) == Rhino.Input.GetResult.Object 
        && go.ObjectCount == 2)
      {
        railref0 = go.Object(0);
        railref1 = go.Object(1);
        rc = Rhino.Commands.Result.Success;
      }
      else
      {
        railref0 = null;
        railref1 = null;
        // On failure both references are null and CommandResult turns the get outcome, such as
        // Cancel, into the command result.
        rc = go.CommandResult();
      }
      go.ClearObjects();
      return rc;
    }

    /// <summary>
    /// GetPoint used for the second pick of a new ruling; it carries the first pick and the best
    /// matching parameter found while the mouse moves.
    /// </summary>
    public class GetRulingPoint : GetPoint
    {
      public NurbsCurve Rail0
      {
        // m_rail0i selects the rail of the first pick, so Rail0 here is the picked rail and Rail1
        // the other one, whichever rails of the vm they are.
        get { return m_rail0i==0?m_vm.Rail0:m_vm.Rail1; }
      }

      public NurbsCurve Rail1
      {
        get { return m_rail1i == 0 ? m_vm.Rail0 : m_vm.Rail1; }
      }

      public DevLoftVM m_vm;
      public int m_rail0i, m_rail1i;
      /// <summary>
      /// m_t1 is the cursor's parameter on the other rail; the m_best values stay NaN until the
      /// first mouse move.
      /// </summary>
      public double m_t0, m_t1 = double.NaN;
      public double m_best_t0 = double.NaN, m_best_t1 = double.NaN;
      public GetRulingPoint(int r0i, int r1i, double t0, DevLoftVM vm)
      {
        m_rail0i = r0i;
        m_rail1i = r1i;
        m_t0 = t0;
        m_vm = vm;
      }
    }


    public static GetResult AddRuling(DevLoftVM vm, bool addoptions)
    {
      int opt_index_add = -1, opt_index_undo = -1;


      GetResult rc = Rhino.Input.GetResult.NoResult;

      while (true)
      {
        // A polycurve of both rails lets one constrained pick land on either rail: segment 0 is
        // Rail0 and segment 1 is Rail1.
        var curve = new PolyCurve();
        curve.Append(vm.Rail0);
        curve.AppendSegment(vm.Rail1);
        var gp = new GetPoint();
        gp.AcceptNothing(true);
        gp.Constrain(curve, false);
        gp.SetCommandPrompt(LOC.STR("Ruling point on one curve"));
        // Undo is offered only while there are added rulings to pop.
        if (vm.AddedCount > 0)
          opt_index_undo = gp.AddOption(LOC.COMMANDOPTIONVALUE("Undo"));
        if (addoptions)
          opt_index_add = gp.AddOption(LOC.COMMANDOPTIONVALUE("Untwist"));
        rc = gp.Get();
        if (rc == GetResult.Option)
        {
          if (opt_index_add == gp.Option().Index)
            vm.UntwistRulings();
          else if (opt_index_undo == gp.Option().Index)
          {
            // PopAddedRuling gives the FixedRulings index of the last added ruling, or a negative
            // value when there is none; Rulings is cleaned by value before that index is removed.
            int ri = vm.PopAddedRuling();
            if (ri >= 0)
            {
              vm.Rulings.Remove(vm.FixedRulings[ri]);
              vm.FixedRulings.RemoveAt(ri);

              vm.ResetSurfaces();
              vm.Document?.Views?.Redraw();
            }
          }
        }
        else
        {
          if (rc != GetResult.Point)
            break;

          int modify_ruling = -1;
          int ruling_rail = -1;

          // Pick radius in pixels; GetWorldToScreenScale turns it into world units, so at 4 pixels
          // per unit it becomes 3 units.
          double radius = 12;

          var rulings = vm.FixedRulings;
          var frulings = rulings.ToArray();

          double ct;
          if (gp.PointOnCurve(out ct) != null)
          {
            // SegmentIndex says which rail was hit and SegmentCurveParameter turns the polycurve
            // parameter into that rail's own parameter.
            int rail_index = curve.SegmentIndex(ct);
            double rail_t = curve.SegmentCurveParameter(ct);

            double pixels_per_unit = 1.0;
            var picked_pt = gp.Point();
            if (gp.View().ActiveViewport.GetWorldToScreenScale(picked_pt, out pixels_per_unit))
            {
              var rail = rail_index == 0 ? vm.Rail0 : vm.Rail1;
              var pt = curve.PointAt(ct);

              if (rulings != null)
              {
                var pick_radius = radius / pixels_per_unit;
                var count = rulings.Count();
                for (int i = 0; i < count; i++)
                {
                  // X is a Rail0 parameter and Y a Rail1 parameter, so the end on the picked rail
                  // is compared; the first ruling within the radius wins.
                  if (rail.PointAt(rail_index == 0 ? frulings[i].X : frulings[i].Y).DistanceTo(pt) < pick_radius)
                  {
                    modify_ruling = i;
                    ruling_rail = rail_index;
                    break;
                  }
                }
              }
            }

            // A pick near a fixed ruling re-picks that end on the same rail, with a line drawn
            // from the ruling's fixed opposite end.
            if (modify_ruling >= 0 && ruling_rail >= 0)
            {
              gp.ClearCommandOptions();
              gp.ClearConstraints();
              gp.Constrain(rail_index == 0 ? vm.Rail0 : vm.Rail1, false);
              gp.SetCommandPrompt(LOC.STR("Adjust ruling point"));
              var bp = rail_index == 0 ? vm.Rail1.PointAt(frulings[modify_ruling].Y) : vm.Rail0.PointAt(frulings[modify_ruling].X);
              gp.SetBasePoint(bp, false);
              gp.DrawLineFromPoint(bp, false);

              rc = gp.Get();
              // Escape or Enter here drops the adjustment and goes back to the first prompt.
              if (rc == GetResult.Cancel || rc == GetResult.Nothing)
                continue;
              // The pick is constrained to one rail, so ct is that rail's parameter and the other
              // end is kept.
              if (rc== GetResult.Point && gp.PointOnCurve(out ct) != null)
              {
                if (rail_index == 0)
                  vm.SetFixedRuling(modify_ruling, ct, frulings[modify_ruling].Y);
                else
                  vm.SetFixedRuling(modify_ruling, frulings[modify_ruling].X, ct);
              }
            }
            else
            {
              // A new ruling: 1 - rail_index selects the other rail, and the first pick's
              // parameter seeds the preview.
              var gpp = new GetRulingPoint(rail_index, 1 - rail_index, rail_t, vm);
              gpp.SetCommandPrompt(LOC.STR("Ruling point on other curve"));
              gpp.Constrain(rail_index == 0 ? vm.Rail1 : vm.Rail0, false);
              // The preview handlers are attached only for this Get and detached right after it.
              gpp.DynamicDraw += Gp_DynamicDraw;
              gpp.MouseMove += Gp_MouseMove;
              rc = gpp.Get();
              gpp.MouseMove -= Gp_MouseMove;
              gpp.DynamicDraw -= Gp_DynamicDraw;

              // Unlike the adjust branch, Escape or Enter at this prompt ends AddRuling.
              if (rc != Rhino.Input.GetResult.Point)
                break;

              if (gpp.PointOnCurve(out ct) != null)
              {
                // The second pick is constrained to a single rail, so ct is already that rail's
                // own parameter.
                if (rail_index == 0)
                  vm.AddFixedRuling(rail_t, ct);
                else
                  vm.AddFixedRuling(ct, rail_t);
              }
            }
          }
          // Each handled pick untwists the rulings again so the preview follows the change.
          vm.UntwistRulings();
        }
      }
      return rc;
    }

    /// <summary>
    /// Draws the minimum-twist ruling as a purple line of width 2 and the raw cursor ruling in
    /// light gray.
    /// </summary>
    private static void Gp_DynamicDraw(object sender, GetPointDrawEventArgs e)
    {

      var gp = sender as GetRulingPoint;
      if (gp != null && !double.IsNaN(gp.m_best_t1) && !double.IsNaN(gp.m_best_t1))
      {
        var pt0 = gp.Rail0.PointAt(gp.m_best_t0);
        var pt1 = gp.Rail1.PointAt(gp.m_best_t1);
        var color = Color.Purple;
        e.Display.DrawLine(pt0, pt1, color, 2);

        pt0 = gp.Rail0.PointAt(gp.m_t0);
        pt1 = gp.Rail1.PointAt(gp.m_t1);
        color = Color.LightGray;
        e.Display.DrawLine(pt0, pt1, color);
      }
    }

    private static void Gp_MouseMove(object sender, GetPointMouseEventArgs e)
    {
      var gp = sender as GetRulingPoint;
      // ClosestPoint writes the cursor's parameter on the other rail straight into m_t1.
      if (gp != null && gp.Rail1.ClosestPoint(e.Point, out gp.m_t1))
      {
        var domain = gp.Rail1.Domain;
        // Consecutive fixed rulings are scanned for a gap holding m_t1 on the other rail; a match
        // narrows the search to the inner 80% of that gap, so neighbours at 2 and 4 give [2.2,
        // 3.8].
        var rulings = gp.m_vm.FixedRulings.ToArray();
        var count = rulings.Count();
        for (int i = 1; i < count; i++)
        {
          if (gp.m_t1 >= rulings[i-1][gp.m_rail1i] && 
              gp.m_t1 <= rulings[i][gp.m_rail1i] )
          {
            var del = rulings[i][gp.m_rail1i] - rulings[i - 1][gp.m_rail1i];

            domain.T0 = rulings[i - 1][gp.m_rail1i] + 0.1 * del;
            domain.T1 = rulings[i - 1][gp.m_rail1i] + 0.9 * del;
          }
        }
        var r0 = gp.Rail0;
        var r1 = gp.Rail1;
        var sh0 = 1.0;
        // The first pick stays put while RulingMinTwist updates m_best_t1 within the domain.
        gp.m_best_t0 = gp.m_t0;
        DevelopableSrf.RulingMinTwist(r0, gp.m_t0, r1, gp.m_t1, domain, ref gp.m_best_t1, ref sh0);
      }
    }


    /// <summary>
    /// Static, so the curvature toggle persists across command runs and is shared with the conduit.
    /// </summary>
    private static bool curvaturedisplay = false;
    public class DevRulingsConduit : DisplayConduit
    {
      private static DevRulingsConduit _instance;

      /// <summary>
      /// Created on first use and shared by every run of the command.
      /// </summary>
      internal static DevRulingsConduit Instance => _instance ?? (_instance = new DevRulingsConduit());

      public DevLoftVM vm;

      public bool DrawCurvature
      {
        get { return m_bDrawCurvature; }
        set { m_bDrawCurvature = value; }
      }

      protected override void PreDrawObjects(DrawEventArgs e)
      {
        // False-colour meshes are drawn under the objects, and only once surfaces exist.
        if (DrawCurvature)
        {
          var surfs = vm.Surfaces;
          if (surfs == null || surfs.Count() == 0 || surfs[0] == null
            || surfs[0].Faces == null || surfs.Count() == 0
            || surfs[0].Faces[0] == null)
            return;
          foreach (var m in vm.Meshes)
          {
            if (m != null)
              e.Display.DrawMeshFalseColors(m);
          }
        }
      }


      protected override void DrawOverlay(DrawEventArgs e)
      {
        // Surface wires are drawn first, then every ruling in dark red between its points on both
        // rails.
        var surfs = vm.Surfaces;
        if (surfs != null && surfs.Count() > 0 && surfs[0] != null
          && surfs[0].Faces != null && surfs.Count() > 0
          && surfs[0].Faces[0] != null)
        {
          foreach (var s in surfs)
            e.Display.DrawBrepWires(s, Color.LightGray);
        }

        if (vm?.Rulings == null)
          return;
        var c = Color.DarkRed;

        foreach (var ruling in vm.Rulings)
        {
          var p0 = vm.Rail0.PointAt(ruling.X);
          var p1 = vm.Rail1.PointAt(ruling.Y);
          e.Display.DrawLine(p0, p1, c, 1);
        }
      }
      private bool m_bDrawCurvature;
    }
  }
}
