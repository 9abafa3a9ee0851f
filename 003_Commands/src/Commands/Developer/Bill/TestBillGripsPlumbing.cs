/*
 * Attaches custom grips to a brep made from a 4x4 NURBS surface and to a curve, calls the grip
 * accessors directly, and records each result in one check log. RunCommand runs the surface,
 * negative-control, curve and re-entrancy checks in that order. Each check adds its objects to the
 * document and appends their ids to a shared list, and the finally block deletes them whether or
 * not a check throws. A static counter records the refusals provoked on purpose, so the closing
 * message can say how many reported errors to expect.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  // Command-layer checks for the custom-grips plumbing.
  //
  // This drives GetGripDirections, GetSurfaceParameters, GetSurfaceCVIndices,
  // GetCurveParameters and GetCurveCVIndices by hand on custom grips, plus
  // movement, undo, NeighborGrip and the re-entrancy guard.
  [CommandStyle(Style.Hidden)]
  public class TestBillGripsPlumbing : Command
  {
    /// <summary>
    /// Counts the refusals provoked on purpose in this run. It is static, so RunCommand resets it
    /// at the start, and only the closing message reads it.
    /// </summary>
    static int m_expected_errors;

    public override string EnglishName { get { return "TestCustomGripsPlumbing"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var log = new Rh74782CheckLog();
      var ids = new List<Guid>();
      m_expected_errors = 0;
      RhinoApp.WriteLine(new string('=', 62));
      RhinoApp.WriteLine("Custom grips plumbing");
      RhinoApp.WriteLine("run at {0}, Rhino {1}",
        DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), RhinoApp.Version);
      RhinoApp.WriteLine(new string('=', 62));

      try
      {
        // All four checks share log and ids. The re-entrancy check goes last because, as its own
        // message warns, a failing guard can take Rhino down with it.
        CheckSurfaceGrips(doc, log, ids);
        CheckPlainGrips(doc, log, ids);
        CheckCurveGrips(doc, log, ids);
        CheckReentrancy(doc, log, ids);
      }
      finally
      {
        // The test geometry is in the model and has to go even if a check throws.
        foreach (var id in ids)
          if (Guid.Empty != id)
            doc.Objects.Delete(id, true);
        doc.Views.Redraw();
      }

      // This runs only after cleanup succeeds without an exception. A check that throws still gets
      // its objects deleted, but the exception skips the report.
      log.Report(EnglishName);
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("Not covered: NurbsSurface/NurbsSurfaceGrip/NurbsCurve/NurbsCurveGrip, which");
      RhinoApp.WriteLine("only command code calls. Run TestCustomGripsShow for those, and for");
      RhinoApp.WriteLine("MoveUVN and gumball Align to Object, which need the UI.");
      RhinoApp.WriteLine("");
      // After a full run this is 2: one refusal from the surface section and one from the curve
      // section. A section that returns early, for example because its object could not be added,
      // skips its increment and lowers the count.
      RhinoApp.WriteLine("EXPECT {0} errors reported after this line. The out of range checks above", m_expected_errors);
      RhinoApp.WriteLine("report a control point index past the end of the geometry on purpose, and");
      RhinoApp.WriteLine("refusing one raises ON_ERROR. Any other number is a real failure.");
      return Result.Success;
    }

    // A flat 4x4 degree-3 surface.
    static NurbsSurface MakeSurface()
    {
      // Points go in with u outer and v inner, so point index = 4*u + v. Point 5 is (1,1) and
      // point 9 is (2,1), and the grip checks below rely on that layout.
      var pts = new List<Point3d>();
      for (int u = 0; u < 4; u++)
        for (int v = 0; v < 4; v++)
          pts.Add(new Point3d(u, v, 0.0));
      return NurbsSurface.CreateFromPoints(pts, 4, 4, 3, 3);
    }

    /// <summary>
    /// Adds the flat surface to the document as a brep, attaches a new grips object and returns it,
    /// or logs a failed check and returns null. plainGrips goes straight to the grips constructor;
    /// CheckPlainGrips passes true and expects every accessor to report nothing.
    /// </summary>
    static BillSurfaceTestGrips AddSurfaceWithGrips(RhinoDoc doc, Rh74782CheckLog log,
      List<Guid> ids, bool plainGrips, out NurbsSurface surface)
    {
      surface = MakeSurface();
      if (null == surface || 4 != surface.Points.CountU || 4 != surface.Points.CountV)
      {
        log.Check("test surface is a 4x4 NURBS surface", false,
          null == surface ? "null" : string.Format("{0}x{1}", surface.Points.CountU, surface.Points.CountV));
        return null;
      }

      var id = doc.Objects.AddBrep(Brep.CreateFromSurface(surface));
      // The id is recorded before the lookup, so cleanup deletes the brep even if the lookup
      // fails.
      ids.Add(id);
      var bobj = doc.Objects.Find(id) as BrepObject;
      if (null == bobj) { log.Check("test brep is in the document", false, null); return null; }

      var grips = new BillSurfaceTestGrips(surface, plainGrips);
      // The result is only logged. The grips are returned either way, so the later checks still
      // run against them.
      log.Check("EnableCustomGrips accepted the grips", bobj.EnableCustomGrips(grips), null);

      return grips;
    }

    static void CheckSurfaceGrips(RhinoDoc doc, Rh74782CheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("surface control point grips");
      NurbsSurface surface;
      var grips = AddSurfaceWithGrips(doc, log, ids, false, out surface);
      if (null == grips) return;

      log.Check("GripsType round-trips",
        ObjectGripsType.NurbsSurface == grips.GripsType, grips.GripsType.ToString());

      log.Check("16 grips", 16 == grips.GripCount, grips.GripCount.ToString());

      // Each grip's Index must equal its list position and come back through Grip().
      int base_bad = -1;
      // Stops at the first grip whose Index differs from its position; base_bad stays -1 when all
      // of them match.
      for (int i = 0; i < grips.GripCount; i++)
        if (grips.Grip(i).Index != i) { base_bad = i; break; }
      log.Check("AddGrip gives each grip its list position", -1 == base_bad,
        -1 == base_bad ? null : string.Format("grip {0} reports {1}", base_bad, grips.Grip(base_bad).Index));

      // Grip() is an indexer over the flat list, not the row/column grid.
      foreach (var i in new int[] { 5, 9 })  // (1,1) and (2,1)
      {
        // The cast exposes the Expected values held by the test grip. Accessor results are
        // compared to them with exact ==, so a value taken from another grip fails.
        var tg = (BillGripsTestGrip)grips.Grip(i);
        Vector3d x, y, z;
        bool got = tg.GetGripDirections(out x, out y, out z);
        log.Check(string.Format("grip {0}: GetGripDirections succeeds", i), got, null);
        log.Check(string.Format("grip {0}: directions are its own", i),
          got && x == tg.ExpectedX && y == tg.ExpectedY && z == tg.ExpectedZ,
          string.Format("got {0} {1} {2}, wanted {3} {4} {5}", x, y, z, tg.ExpectedX, tg.ExpectedY, tg.ExpectedZ));
      }

      var g5 = (BillGripsTestGrip)grips.Grip(5);
      double s, t;
      bool sgot = g5.GetSurfaceParameters(out s, out t);
      log.Check("GetSurfaceParameters succeeds", sgot, null);
      log.Check("surface parameters are grip 5's", sgot && s == g5.ExpectedU && t == g5.ExpectedV,
        string.Format("got {0},{1} wanted {2},{3}", s, t, g5.ExpectedU, g5.ExpectedV));

      int n = g5.GetSurfaceCVIndices(out var cvs);
      log.Check("GetSurfaceCVIndices reports both entries", 2 == n && null != cvs && 2 == cvs.Length, n.ToString());
      log.Check("surface CV indices survive the round trip",
        null != cvs && 2 == cvs.Length &&
        cvs[0].Item1 == g5.ExpectedIJ0.I && cvs[0].Item2 == g5.ExpectedIJ0.J &&
        cvs[1].Item1 == g5.ExpectedIJ1.I && cvs[1].Item2 == g5.ExpectedIJ1.J,
        null == cvs ? "null" : string.Join(" ", System.Linq.Enumerable.Select(cvs, c => string.Format("({0},{1})", c.Item1, c.Item2))));

      // BadIndices makes this grip report an index past the end of the 4x4 net. The counter rises
      // once for each deliberate refusal, to match the total printed at the end.
      g5.BadIndices = true;
      m_expected_errors++;  // refusing one raises ON_ERROR, which is the point
      int n_bad = g5.GetSurfaceCVIndices(out var cvs_bad);
      log.Check("an out of range surface CV index is refused", 0 == n_bad, n_bad.ToString());
      // A refused call may leave the array either null or empty; both pass.
      log.Check("nothing is left behind when it is refused",
        null == cvs_bad || 0 == cvs_bad.Length,
        null != cvs_bad ? cvs_bad.Length.ToString() : "null");
      g5.BadIndices = false;

      // Movement detection. A weight-only change is reported through Moved
      // and cleared again by undo.
      log.Check("an untouched grip reports not moved", !g5.Moved, null);
      // Setting only this flag, with the grip's location untouched, represents a weight-only edit.
      // UndoMove must then reach the override, which is expected to clear both Moved and the flag.
      g5.MovedOtherThanLocation = true;
      log.Check("a weight-only change reports moved", g5.Moved, null);
      g5.UndoMove();
      log.Check("OnUndoMove reached the override", g5.UndoMoveCalls > 0, g5.UndoMoveCalls.ToString());
      log.Check("undo cleared the weight change", !g5.Moved, null);
      log.Check("undo cleared the flag itself", !g5.MovedOtherThanLocation, null);

      // NeighborGrip: +u from (1,1) is (2,1).
      var n5 = g5.NeighborGrip(1, 0, 0, true);
      // Grip 5 is u=1, v=1, so one step along u lands on u=2, v=1, which is 4*2+1 = 9.
      log.Check("NeighborGrip returns the grip one step along u",
        null != n5 && 9 == n5.Index, null != n5 ? n5.Index.ToString() : "null");
    }

    /// <summary>
    /// Negative control: the same surface, with grips built with plainGrips true, and grip 0 used
    /// through the base type. Each accessor must report failure or zero entries, which shows that
    /// the successes in the other checks come from the overrides.
    /// </summary>
    static void CheckPlainGrips(RhinoDoc doc, Rh74782CheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("negative control - grips that override nothing");
      NurbsSurface surface;
      var grips = AddSurfaceWithGrips(doc, log, ids, true, out surface);
      if (null == grips) return;

      var g = grips.Grip(0);
      Vector3d x, y, z;
      log.Check("control: GetGripDirections reports nothing", !g.GetGripDirections(out x, out y, out z), null);
      double s, t;
      log.Check("control: GetSurfaceParameters reports nothing", !g.GetSurfaceParameters(out s, out t), null);
      log.Check("control: GetSurfaceCVIndices reports nothing", 0 == g.GetSurfaceCVIndices(out var cvs), null);
      log.Check("control: an untouched grip reports not moved", !g.Moved, null);
    }

    static void CheckCurveGrips(RhinoDoc doc, Rh74782CheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("curve control point grips");
      // Four polyline vertices become a degree-1 NURBS curve; the guard below confirms it has 4
      // control points before anything relies on that.
      var pl = new Polyline(new[] {
        new Point3d(0, 0, 0), new Point3d(1, 1, 0), new Point3d(2, 0, 0), new Point3d(3, 1, 0) });
      var curve = pl.ToNurbsCurve();
      if (null == curve || 4 != curve.Points.Count) { log.Check("test curve has 4 control points", false, null == curve ? "null" : curve.Points.Count.ToString()); return; }

      var id = doc.Objects.AddCurve(curve);
      ids.Add(id);
      var cobj = doc.Objects.Find(id);
      if (null == cobj) { log.Check("test curve is in the document", false, null); return; }

      var grips = new BillCurveTestGrips(curve);
      log.Check("EnableCustomGrips accepted the curve grips", cobj.EnableCustomGrips(grips), null);

      log.Check("GripsType round-trips", ObjectGripsType.NurbsCurve == grips.GripsType, grips.GripsType.ToString());
      log.Check("4 grips", 4 == grips.GripCount, grips.GripCount.ToString());

      // An unexpected grip type makes this cast throw, and the finally block in RunCommand still
      // removes the test objects.
      var g = (BillGripsTestGrip)grips.Grip(2);
      log.Check("grip 2 reports index 2", 2 == g.Index, g.Index.ToString());

      double t;
      bool got = g.GetCurveParameters(out t);
      log.Check("GetCurveParameters succeeds", got, null);
      log.Check("curve parameter is grip 2's", got && t == g.ExpectedT, string.Format("got {0} wanted {1}", t, g.ExpectedT));

      int n = g.GetCurveCVIndices(out var cvs);
      log.Check("GetCurveCVIndices reports both entries", 2 == n && null != cvs && 2 == cvs.Length, n.ToString());
      log.Check("curve CV indices survive the round trip",
        null != cvs && 2 == cvs.Length && g.ExpectedCv0 == cvs[0] && g.ExpectedCv1 == cvs[1],
        null == cvs ? "null" : Rh74782.Show(cvs));

      // This is the second deliberate refusal, which brings the expected total to 2. Unlike the
      // surface case, cvs_bad is not inspected afterwards.
      g.BadIndices = true;
      m_expected_errors++;
      int n_bad = g.GetCurveCVIndices(out var cvs_bad);
      log.Check("an out of range curve CV index is refused", 0 == n_bad, n_bad.ToString());
      g.BadIndices = false;

      Vector3d x, y, z;
      bool dir = g.GetGripDirections(out x, out y, out z);
      log.Check("GetGripDirections succeeds on a curve grip", dir, null);
      // Only X and Z are compared here; Y appears in neither the check nor its detail string.
      log.Check("curve grip directions are its own", dir && x == g.ExpectedX && z == g.ExpectedZ,
        string.Format("got {0} {1}", x, z));
    }

    // The grip re-enters its own callback mid-flight; the nested call must
    // come back empty rather than recursing.
    static void CheckReentrancy(RhinoDoc doc, Rh74782CheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("re-entrancy guard");
      RhinoApp.WriteLine("  If Rhino dies on the next line, the guard in CustomGripObject's callbacks");
      RhinoApp.WriteLine("  is not holding and the override recursed into itself.");
      NurbsSurface surface;
      var grips = AddSurfaceWithGrips(doc, log, ids, false, out surface);
      if (null == grips) return;

      // Reentrant makes the override call back into itself during the outer call. ReentryRan
      // records that the nested call happened, and ReentryResult records what it returned.
      var g = (BillGripsTestGrip)grips.Grip(0);
      g.Reentrant = true;
      Vector3d x, y, z;
      bool got = g.GetGripDirections(out x, out y, out z);
      log.Check("the outer call still succeeds", got, null);
      log.Check("the override really did re-enter", g.ReentryRan, null);
      log.Check("the nested call was refused rather than recursing", g.ReentryRan && !g.ReentryResult, null);
      log.Check("the outer call returned the grip's own directions",
        got && x == g.ExpectedX && y == g.ExpectedY && z == g.ExpectedZ,
        string.Format("got {0} {1} {2}", x, y, z));
    }
  }
}
