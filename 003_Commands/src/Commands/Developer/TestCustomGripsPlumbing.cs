/*
 * Exercises the custom grip callbacks from a hidden command. A test grip returns values computed
 * from its own indices. Two grip collections lay those grips over the control points of a 4x4
 * surface and a 4-point curve. The command attaches the collections to objects it adds to the
 * document. Each check method builds its own object, calls the public Get wrappers and compares
 * the results with the grip's Expected values through a shared log that tallies passes and
 * failures. Added ids collect in one list that the finally block deletes, and a static counter
 * tracks the errors raised on purpose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  // Counts checks, prints each as PASS or FAIL, and sums them up at the end.
  internal class GripsCheckLog
  {
    /// <summary>
    /// Total number of checks made, passed or failed; Report uses it as the denominator when
    /// listing failures.
    /// </summary>
    int m_checks;
    /// <summary>
    /// Labels of the failed checks in the order they ran, printed again one per line by Report.
    /// </summary>
    readonly List<string> m_failures = new List<string>();

    /// <summary>
    /// Joins integers inside brackets for failure details, so {2,3} becomes "[2,3]".
    /// </summary>
    internal static string Show(IEnumerable<int> values)
    {
      return "[" + string.Join(",", values) + "]";
    }

    /// <summary>
    /// Every call counts toward the total. The detail text is printed only on failure, so callers
    /// may build it from values that mean nothing when the check passes.
    /// </summary>
    internal void Check(string label, bool condition, string detail = null)
    {
      m_checks++;
      if (condition)
      {
        RhinoApp.WriteLine("  PASS  " + label);
      }
      else
      {
        m_failures.Add(label);
        RhinoApp.WriteLine("  FAIL  " + label + (string.IsNullOrEmpty(detail) ? "" : "  <-- " + detail));
      }
    }

    /// <summary>
    /// Prints a rule of 62 '=' characters, then either the failing labels or the passed total. For
    /// example, 3 failures out of 40 checks prints "name: 3 of 40 checks FAILED:" followed by three
    /// lines.
    /// </summary>
    internal void Report(string commandName)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine(new string('=', 62));
      if (m_failures.Count > 0)
      {
        RhinoApp.WriteLine("{0}: {1} of {2} checks FAILED:", commandName, m_failures.Count, m_checks);
        foreach (var failure in m_failures)
          RhinoApp.WriteLine("  - " + failure);
      }
      else
      {
        RhinoApp.WriteLine("{0}: all {1} checks passed", commandName, m_checks);
      }
      RhinoApp.WriteLine(new string('=', 62));
    }
  }

  // A grip that overrides the evaluation callbacks and reports values derived
  // from its own indices, so each check can tell which grip answered.
  internal class BillGripsTestGrip : CustomGripObject
  {
    /// <summary>
    /// Backs the Weight override so a value set on the grip reads back unchanged; it starts at 1.0.
    /// </summary>
    double m_weight = 1.0;

    public override double Weight { get => m_weight; set => m_weight = value; }

    /// <summary>
    /// Grid position and control point index, filled in by the grips collection. CvCount is the
    /// modulus that the second Expected index wraps with, and it defaults to 4.
    /// </summary>
    internal int I, J, CvIndex;
    internal int CvCount = 4;

    // The directions are derived from I and J, so a grip that read the wrong pair
    // of control points reports back the wrong vectors and says so loudly.
    internal Vector3d ExpectedX { get { return new Vector3d(1.0 + I, 0, 0); } }
    internal Vector3d ExpectedY { get { return new Vector3d(0, 2.0 + J, 0); } }
    internal Vector3d ExpectedZ { get { return new Vector3d(0, 0, 3.0 + I + J); } }
    internal double ExpectedU { get { return 0.125 * I; } }
    internal double ExpectedV { get { return 0.25 * J; } }
    /// <summary>
    /// Parameters scale with the indices. Grip 5 on the surface has I=1 and J=1, so it expects
    /// u=0.125 and v=0.25. Curve grip 2 has CvIndex 2, so it expects t=1.0.
    /// </summary>
    internal double ExpectedT { get { return 0.5 * CvIndex; } }

    // Calling GetGripDirections from in here is the whole point of the guard.
    // Guarded, the nested call comes back false without touching anything;
    // unguarded, it would call this again and recurse.
    internal bool Reentrant;
    /// <summary>
    /// ReentryRan is set once the nested call has returned, and ReentryResult keeps what that
    /// nested GetGripDirections reported.
    /// </summary>
    internal bool ReentryRan;
    internal bool ReentryResult;
    /// <summary>
    /// Counts OnUndoMove calls, so the undo check can see that the override was reached.
    /// </summary>
    internal int UndoMoveCalls;
    // When set, the two CV index lookups report entries that are not in the
    // geometry.
    internal bool BadIndices;

    /// <summary>
    /// The outputs are zeroed first because out parameters must be assigned on every path. The
    /// nested call's vectors are discarded, and this method always reports the Expected vectors and
    /// true, whatever the nested call returned.
    /// </summary>
    protected override bool EvaluateGripDirections(out Vector3d x, out Vector3d y, out Vector3d z)
    {
      x = y = z = Vector3d.Zero;
      if (Reentrant)
      {
        Vector3d rx, ry, rz;
        ReentryResult = GetGripDirections(out rx, out ry, out rz);
        ReentryRan = true;
      }
      x = ExpectedX;
      y = ExpectedY;
      z = ExpectedZ;
      return true;
    }

    protected override bool EvaluateSurfaceParameters(out double u, out double v)
    {
      u = ExpectedU;
      v = ExpectedV;
      return true;
    }

    protected override bool EvaluateCurveParameter(out double t)
    {
      t = ExpectedT;
      return true;
    }

    internal IndexPair ExpectedIJ0 { get { return new IndexPair(I, J); } }
    /// <summary>
    /// The second entry steps both indices by one and wraps at CvCount. For example, I=3 and J=3
    /// with CvCount 4 gives (0,0), so the pair stays inside the 4x4 grid.
    /// </summary>
    internal IndexPair ExpectedIJ1 { get { return new IndexPair((I + 1) % CvCount, (J + 1) % CvCount); } }
    internal int ExpectedCv0 { get { return CvIndex; } }
    internal int ExpectedCv1 { get { return (CvIndex + 1) % CvCount; } }

    protected override IndexPair[] EvaluateSurfaceCVIndices()
    {
      // The second entry adds 100 to each index, far past the 4x4 grid, so the wrapper has an
      // entry it must refuse.
      if (BadIndices)
        return new IndexPair[] { new IndexPair(I, J), new IndexPair(I + 100, J + 100) };
      return new IndexPair[] { ExpectedIJ0, ExpectedIJ1 };
    }

    protected override int[] EvaluateCurveCVIndices()
    {
      if (BadIndices)
        return new int[] { CvIndex, CvIndex + 100 };
      return new int[] { ExpectedCv0, ExpectedCv1 };
    }

    protected override void OnUndoMove()
    {
      UndoMoveCalls++;
    }
  }

  // A grip that overrides nothing at all, so every routine has to be safe on
  // something that does nothing.
  internal class BillPlainTestGrip : CustomGripObject
  {
  }

  /// <summary>
  /// Surface grip collection with one grip per control point, stored u-major, so grip index equals
  /// i*CountV+j.
  /// </summary>
  internal class BillSurfaceTestGrips : CustomObjectGrips
  {
    readonly NurbsSurface m_surface;

    /// <summary>
    /// plainGrips picks the grips that override nothing. Otherwise each grip gets its grid
    /// position, with CvIndex set to i and CvCount set to CountU. Both locations start at the
    /// control point, so no grip begins as moved.
    /// </summary>
    internal BillSurfaceTestGrips(NurbsSurface surface, bool plainGrips) : base(ObjectGripsType.Surface)
    {
      m_surface = surface;
      for (var i = 0; i < surface.Points.CountU; i++)
      {
        for (var j = 0; j < surface.Points.CountV; j++)
        {
          CustomGripObject grip;
          if (plainGrips)
          {
            grip = new BillPlainTestGrip();
          }
          else
          {
            grip = new BillGripsTestGrip { I = i, J = j, CvIndex = i, CvCount = surface.Points.CountU };
          }
          grip.CurrentLocation = surface.Points.GetControlPoint(i, j).Location;
          grip.OriginalLocation = grip.CurrentLocation;
          AddGrip(grip);
        }
      }
    }

    protected override NurbsSurface NurbsSurface()
    {
      return m_surface;
    }

    protected override GripObject NurbsSurfaceGrip(int i, int j)
    {
      // Inverts the u-major layout: (1,1) on a 4x4 surface gives 1*4+1=5. An index outside the
      // grip list gives null instead of throwing.
      var index = i * m_surface.Points.CountV + j;
      return index >= 0 && index < GripCount ? Grip(index) : null;
    }

    /// <summary>
    /// Only r and s steps are used on a surface, so any t step or any grip index outside the list
    /// returns null. wrap is not read, so a step off an edge also returns null.
    /// </summary>
    protected override GripObject NeighborGrip(int gripIndex, int dr, int ds, int dt, bool wrap)
    {
      if (dt != 0 || gripIndex < 0 || gripIndex >= GripCount)
        return null;
      var cvCountV = m_surface.Points.CountV;
      // Example: grip 5 with dr=1 and ds=0 gives i=5/4+1=2 and j=5%4=1, so the result is grip
      // 2*4+1=9, which the surface check expects.
      var i = gripIndex / cvCountV + dr;
      var j = gripIndex % cvCountV + ds;
      if (i < 0 || i >= m_surface.Points.CountU || j < 0 || j >= cvCountV)
        return null;
      return Grip(i * cvCountV + j);
    }

    /// <summary>
    /// Returns null when no grip has moved, so nothing is replaced. Otherwise it copies the
    /// surface, writes each test grip's current location to its (I,J) control point, and wraps the
    /// copy in a brep like the one the command added. Grips without indices are skipped.
    /// </summary>
    protected override GeometryBase NewGeometry()
    {
      var moved = false;
      for (var i = 0; i < GripCount && !moved; i++)
        moved = Grip(i).Moved;
      if (!moved)
        return null;

      var surface = m_surface.Duplicate() as NurbsSurface;
      if (surface == null)
        return null;
      for (var i = 0; i < GripCount; i++)
      {
        if (Grip(i) is BillGripsTestGrip grip)
          surface.Points.SetPoint(grip.I, grip.J, grip.CurrentLocation);
      }
      return Brep.CreateFromSurface(surface);
    }
  }

  internal class BillCurveTestGrips : CustomObjectGrips
  {
    readonly NurbsCurve m_curve;

    internal BillCurveTestGrips(NurbsCurve curve) : base(ObjectGripsType.Curve)
    {
      m_curve = curve;
      for (var i = 0; i < curve.Points.Count; i++)
      {
        var grip = new BillGripsTestGrip { I = i, CvIndex = i, CvCount = curve.Points.Count };
        grip.CurrentLocation = curve.Points[i].Location;
        grip.OriginalLocation = grip.CurrentLocation;
        AddGrip(grip);
      }
    }

    protected override NurbsCurve NurbsCurve()
    {
      return m_curve;
    }

    protected override GripObject NurbsCurveGrip(int i)
    {
      return i >= 0 && i < GripCount ? Grip(i) : null;
    }

    /// <summary>
    /// Only r steps along the curve are honoured. Any s or t step returns null, and a step past
    /// either end returns null without wrapping.
    /// </summary>
    protected override GripObject NeighborGrip(int gripIndex, int dr, int ds, int dt, bool wrap)
    {
      if (ds != 0 || dt != 0)
        return null;
      var index = gripIndex + dr;
      return index >= 0 && index < GripCount ? Grip(index) : null;
    }

    /// <summary>
    /// Uses the same moved test as the surface, then writes every grip's location back to the
    /// control point with the same index on a copy.
    /// </summary>
    protected override GeometryBase NewGeometry()
    {
      var moved = false;
      for (var i = 0; i < GripCount && !moved; i++)
        moved = Grip(i).Moved;
      if (!moved)
        return null;

      var curve = m_curve.Duplicate() as NurbsCurve;
      if (curve == null)
        return null;
      for (var i = 0; i < GripCount; i++)
        curve.Points.SetPoint(i, Grip(i).CurrentLocation);
      return curve;
    }
  }

  // Runs the CustomGripObject and CustomObjectGrips callbacks from a command
  // and logs every check. MoveUVN and gumball Align to Object need the UI and
  // are left to the person.
  [CommandStyle(Style.Hidden)]
  public class TestCustomGripsPlumbing : Command
  {
    public override string EnglishName => "TestCustomGripsPlumbing";

    /// <summary>
    /// The static error count is reset here because the field keeps its value from any earlier run
    /// of the command.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var log = new GripsCheckLog();
      var ids = new List<Guid>();
      m_expected_errors = 0;

      RhinoApp.WriteLine(new string('=', 62));
      RhinoApp.WriteLine("Custom grips plumbing");
      RhinoApp.WriteLine("run at {0}, Rhino {1}",
        DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), RhinoApp.Version);
      RhinoApp.WriteLine(new string('=', 62));

      // Checks run in sequence, and each adds its own object. A failed setup returns early from
      // that check only, so later checks still run.
      try
      {
        CheckSurfaceGrips(doc, log, ids);
        CheckPlainGrips(doc, log, ids);
        CheckCurveGrips(doc, log, ids);
        CheckReentrancy(doc, log, ids);
      }
      finally
      {
        // Removes every object the checks added, even when a check threw. Guid.Empty is skipped
        // because an id is appended before anyone checks whether the add worked.
        foreach (var id in ids)
        {
          if (Guid.Empty != id)
            doc.Objects.Delete(id, true);
        }
        doc.Views.Redraw();
      }

      // The summary follows cleanup, so it prints after all PASS and FAIL lines and before the
      // note on expected errors.
      log.Report(EnglishName);
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("Not covered: NurbsSurface/NurbsSurfaceGrip/NurbsCurve/NurbsCurveGrip, which");
      RhinoApp.WriteLine("only command code calls. Run TestCustomGripsShow for those, and for");
      RhinoApp.WriteLine("MoveUVN and gumball Align to Object, which need the UI.");
      RhinoApp.WriteLine("");
      // The number printed equals the increments made alongside each deliberately out of range
      // call.
      RhinoApp.WriteLine("EXPECT {0} errors reported after this line. The out of range checks above", m_expected_errors);
      RhinoApp.WriteLine("report a control point index past the end of the geometry on purpose, and");
      RhinoApp.WriteLine("refusing one raises ON_ERROR. Any other number is a real failure.");
      return Result.Success;
    }

    // The out of range checks raise this many errors on purpose.
    static int m_expected_errors;

    /// <summary>
    /// Builds a 4x4 grid of points at integer x and y with z=0, and fits a degree 3 by 3 surface
    /// through it. Callers confirm it really has 4x4 control points, because the grip layout and
    /// the neighbor arithmetic rely on that.
    /// </summary>
    static NurbsSurface MakeSurface()
    {
      var points = new List<Point3d>();
      for (var i = 0; i < 4; i++)
      {
        for (var j = 0; j < 4; j++)
          points.Add(new Point3d(i, j, 0));
      }
      return NurbsSurface.CreateFromPoints(points, 4, 4, 3, 3);
    }

    /// <summary>
    /// When the surface, the added brep or its lookup is not as expected, this logs a failed check
    /// and returns null, so callers simply return. The id is recorded before the lookup so cleanup
    /// still deletes it.
    /// </summary>
    static BillSurfaceTestGrips AddSurfaceWithGrips(RhinoDoc doc, GripsCheckLog log, List<Guid> ids, bool plainGrips, out NurbsSurface surface)
    {
      surface = MakeSurface();
      if (surface == null || 4 != surface.Points.CountU || 4 != surface.Points.CountV)
      {
        log.Check("test surface is a 4x4 NURBS surface", false,
          surface == null ? "null" : string.Format("{0}x{1}", surface.Points.CountU, surface.Points.CountV));
        return null;
      }
      var id = doc.Objects.AddBrep(Brep.CreateFromSurface(surface));
      ids.Add(id);
      if (!(doc.Objects.Find(id) is BrepObject brepObject))
      {
        log.Check("test brep is in the document", false, null);
        return null;
      }
      var grips = new BillSurfaceTestGrips(surface, plainGrips);
      log.Check("EnableCustomGrips accepted the grips", brepObject.EnableCustomGrips(grips), null);
      return grips;
    }

    // GetGripDirections, GetSurfaceParameters, GetSurfaceCVIndices, UndoMove
    // and NeighborGrip on surface grips that override the callbacks.
    static void CheckSurfaceGrips(RhinoDoc doc, GripsCheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("surface control point grips");

      var grips = AddSurfaceWithGrips(doc, log, ids, false, out var surface);
      if (grips == null)
        return;

      log.Check("GripsType round-trips", ObjectGripsType.Surface == grips.GripsType,
        grips.GripsType.ToString());
      log.Check("16 grips", 16 == grips.GripCount, grips.GripCount.ToString());

      // Holds the first grip whose Index differs from its list position; -1 means every grip
      // matched.
      var indexBadAt = -1;
      for (var i = 0; i < grips.GripCount; i++)
      {
        if (grips.Grip(i).Index != i) { indexBadAt = i; break; }
      }
      log.Check("AddGrip gives each grip its list position", -1 == indexBadAt,
        -1 == indexBadAt ? null : string.Format("grip {0} reports {1}", indexBadAt, grips.Grip(indexBadAt).Index));

      // Grips 5 and 9 sit at (1,1) and (2,1), so they must answer with different vectors. Grip 5
      // expects (2,0,0), (0,3,0), (0,0,5), and grip 9 expects (3,0,0), (0,3,0), (0,0,6).
      foreach (var i in new[] { 5, 9 })
      {
        var grip = (BillGripsTestGrip)grips.Grip(i);
        var ok = grip.GetGripDirections(out var x, out var y, out var z);
        log.Check(string.Format("grip {0}: GetGripDirections succeeds", i), ok, null);
        log.Check(
          string.Format("grip {0}: directions are its own", i),
          ok && x == grip.ExpectedX && y == grip.ExpectedY && z == grip.ExpectedZ,
          string.Format("got {0} {1} {2}, wanted {3} {4} {5}", x, y, z, grip.ExpectedX, grip.ExpectedY, grip.ExpectedZ));
      }

      var g = (BillGripsTestGrip)grips.Grip(5);
      var uv = g.GetSurfaceParameters(out var u, out var v);
      log.Check("GetSurfaceParameters succeeds", uv, null);
      log.Check("surface parameters are grip 5's",
        uv && u == g.ExpectedU && v == g.ExpectedV,
        string.Format("got {0},{1} wanted {2},{3}", u, v, g.ExpectedU, g.ExpectedV));

      // Grip 5 expects the pairs (1,1) and (2,2).
      var cvCount = g.GetSurfaceCVIndices(out var indexSets);
      log.Check("GetSurfaceCVIndices reports both entries",
        2 == cvCount && indexSets != null && indexSets.Length == 2,
        cvCount.ToString());
      log.Check(
        "surface CV indices survive the round trip",
        indexSets != null && indexSets.Length == 2
          && indexSets[0].Item1 == g.ExpectedIJ0.I && indexSets[0].Item2 == g.ExpectedIJ0.J
          && indexSets[1].Item1 == g.ExpectedIJ1.I && indexSets[1].Item2 == g.ExpectedIJ1.J,
        indexSets == null ? "null" : string.Join(" ", indexSets.Select(pair => string.Format("({0},{1})", pair.Item1, pair.Item2))));

      // A control vertex index past the end of the surface must be refused,
      // which returns 0 and raises one of the expected errors.
      g.BadIndices = true;
      m_expected_errors++;
      var badCvCount = g.GetSurfaceCVIndices(out var badSets);
      log.Check("an out of range surface CV index is refused", 0 == badCvCount, badCvCount.ToString());
      // A refused call may leave the array null or empty, and either one passes.
      log.Check("nothing is left behind when it is refused", badSets == null || badSets.Length == 0,
        badSets == null ? "null" : badSets.Length.ToString());
      // Reset, so the later undo and neighbor checks on grip 5 work on valid indices.
      g.BadIndices = false;

      log.Check("an untouched grip reports not moved", !g.Moved, null);
      // Only the flag changes and the location stays put, so any change in Moved can come only
      // from MovedOtherThanLocation.
      g.MovedOtherThanLocation = true;
      log.Check("a weight-only change reports moved", g.Moved, null);
      g.UndoMove();
      log.Check("OnUndoMove reached the override", g.UndoMoveCalls > 0, g.UndoMoveCalls.ToString());
      log.Check("undo cleared the weight change", !g.Moved, null);
      log.Check("undo cleared the flag itself", !g.MovedOtherThanLocation, null);

      // From grip 5 at (1,1), one step along u is expected to land on (2,1), which is index 9 in
      // the u-major layout.
      var neighbor = g.NeighborGrip(1, 0, 0, true);
      log.Check("NeighborGrip returns the grip one step along u", neighbor != null && 9 == neighbor.Index,
        neighbor == null ? "null" : neighbor.Index.ToString());
    }

    // The negative control: grips that override nothing.
    static void CheckPlainGrips(RhinoDoc doc, GripsCheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("negative control - grips that override nothing");

      var grips = AddSurfaceWithGrips(doc, log, ids, true, out _);
      if (grips == null)
        return;

      // Grip 0 overrides nothing, so each wrapper is expected to report false or 0 instead of
      // values.
      var g = grips.Grip(0);
      log.Check("control: GetGripDirections reports nothing", !g.GetGripDirections(out _, out _, out _), null);
      log.Check("control: GetSurfaceParameters reports nothing", !g.GetSurfaceParameters(out _, out _), null);
      log.Check("control: GetSurfaceCVIndices reports nothing", 0 == g.GetSurfaceCVIndices(out _), null);
      log.Check("control: an untouched grip reports not moved", !g.Moved, null);
    }

    // Curve grips: curve parameter, curve CV indices and grip directions.
    static void CheckCurveGrips(RhinoDoc doc, GripsCheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("curve control point grips");

      // Four points make a degree 1 curve with one control point per vertex, and the count check
      // below confirms this before any grips are built.
      var poly = new Polyline(new Point3d[]
      {
        new Point3d(0, 0, 0), new Point3d(1, 1, 0), new Point3d(2, 0, 0), new Point3d(3, 1, 0),
      });
      var nurbs = poly.ToNurbsCurve();
      if (nurbs == null || 4 != nurbs.Points.Count)
      {
        log.Check("test curve has 4 control points", false, nurbs == null ? "null" : nurbs.Points.Count.ToString());
        return;
      }
      var id = doc.Objects.AddCurve(nurbs);
      ids.Add(id);
      if (!(doc.Objects.Find(id) is RhinoObject curveObject))
      {
        log.Check("test curve is in the document", false, null);
        return;
      }
      var grips = new BillCurveTestGrips(nurbs);
      log.Check("EnableCustomGrips accepted the curve grips", curveObject.EnableCustomGrips(grips), null);

      log.Check("GripsType round-trips", ObjectGripsType.Curve == grips.GripsType, grips.GripsType.ToString());
      log.Check("4 grips", 4 == grips.GripCount, grips.GripCount.ToString());

      // Grip 2 has I=2 and CvIndex 2, so it expects t=1.0, control point indices 2 and 3,
      // x=(3,0,0) and z=(0,0,5).
      var g = (BillGripsTestGrip)grips.Grip(2);
      log.Check("grip 2 reports index 2", 2 == g.Index, g.Index.ToString());

      var t = g.GetCurveParameters(out var curveParam);
      log.Check("GetCurveParameters succeeds", t, null);
      log.Check("curve parameter is grip 2's", t && curveParam == g.ExpectedT,
        string.Format("got {0} wanted {1}", curveParam, g.ExpectedT));

      // GetCurveCVIndices takes the array by ref, so it starts null and the call fills it.
      int[] indices = null;
      var cvCount = g.GetCurveCVIndices(ref indices);
      log.Check("GetCurveCVIndices reports both entries", 2 == cvCount && indices != null && indices.Length == 2, cvCount.ToString());
      log.Check("curve CV indices survive the round trip",
        indices != null && indices.Length == 2 && g.ExpectedCv0 == indices[0] && g.ExpectedCv1 == indices[1],
        indices == null ? "null" : GripsCheckLog.Show(indices));

      // Out of range again, which raises another of the expected errors.
      g.BadIndices = true;
      m_expected_errors++;
      int[] badIndices = null;
      var badCvCount = g.GetCurveCVIndices(ref badIndices);
      log.Check("an out of range curve CV index is refused", 0 == badCvCount, badCvCount.ToString());
      g.BadIndices = false;

      var d = g.GetGripDirections(out var x, out var y, out var z);
      log.Check("GetGripDirections succeeds on a curve grip", d, null);
      log.Check("curve grip directions are its own", d && x == g.ExpectedX && z == g.ExpectedZ,
        string.Format("got {0} {1}", x, z));
    }

    // Setting a grip's Reentrant makes EvaluateGripDirections call
    // GetGripDirections itself. The guard must refuse that nested call rather
    // than let it recurse.
    static void CheckReentrancy(RhinoDoc doc, GripsCheckLog log, List<Guid> ids)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("re-entrancy guard");
      RhinoApp.WriteLine("  If Rhino dies on the next line, the guard in CustomGripObject's callbacks");
      RhinoApp.WriteLine("  is not holding and the override recursed into itself.");

      var grips = AddSurfaceWithGrips(doc, log, ids, false, out _);
      if (grips == null)
        return;
      // Grip 0 is at (0,0), so the outer call must return x=(1,0,0), y=(0,2,0) and z=(0,0,3),
      // whatever the nested call did.
      var g = (BillGripsTestGrip)grips.Grip(0);
      g.Reentrant = true;

      // This single call makes the override issue exactly one nested call, and the checks below
      // read the flags that call set.
      var ok = g.GetGripDirections(out var x, out var y, out var z);
      log.Check("the outer call still succeeds", ok, null);
      log.Check("the override really did re-enter", g.ReentryRan, null);
      // ReentryResult starts false, so ReentryRan is required as well; otherwise a nested call
      // that never happened would pass.
      log.Check("the nested call was refused rather than recursing", g.ReentryRan && !g.ReentryResult, null);
      log.Check(
        "the outer call returned the grip's own directions",
        ok && x == g.ExpectedX && y == g.ExpectedY && z == g.ExpectedZ,
        string.Format("got {0} {1} {2}", x, y, z));
    }
  }
}
