/*
 * Runs eight checks on Brep.CreatePlanarBrepsWithIndexMap, each feeding it a fixed set of curves
 * and checking the returned Breps and the index map. The map gives, for each returned Brep, the
 * positions of the input curves credited to it. Run makes the call, prints the outcome, and
 * applies checks that hold for any input. Each Check method then adds tests specific to its case.
 * Every result goes into one Rh74782CheckLog, which is reported once at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  /// <summary>
  /// Check that Brep.CreatePlanarBrepsWithIndexMap (RH-74782) reports which
  /// input curves ended up in each returned Brep.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestPlanarBrepsIndexMap : Command
  {
    public override string EnglishName { get { return "TestPlanarBrepsIndexMap"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // One log is shared by all checks, so the final report covers every case, even those that
      // return early.
      var log = new Rh74782CheckLog();

      CheckDisjoint(log);
      CheckHole(log);
      CheckMergedSegments(log);
      CheckStrayOpenCurve(log);
      CheckSelfIntersecting(log);
      CheckTwoPlanes(log);
      CheckNullRejected(log);
      CheckMapAgreesWithGeometry(log);

      log.Report(EnglishName);
      return Result.Success;
    }

    /// <summary>
    /// Returns null when the call returns null, so callers stop before reading the map or the
    /// Breps.
    /// </summary>
    static Brep[] Run(Rh74782CheckLog log, string name, IList<Curve> curves, out int[][] map)
    {
      var breps = Brep.CreatePlanarBrepsWithIndexMap(curves, Rh71169.Tol, out map);

      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("{0}: {1} brep(s), map {2}", name, breps == null ? 0 : breps.Length, Rh71169.Show(map));

      if (breps == null)
      {
        // When no Breps come back, the map itself is expected to be null too.
        log.Check(name + ": map is null when the call fails", map == null);
        return null;
      }

      // The map is checked for one entry per returned Brep. Later checks index map and breps
      // together with the same i and rely on this.
      log.Check(name + ": one map entry per returned Brep", map != null && map.Length == breps.Length, map == null ? "null" : string.Format("{0} breps, {1} entries", breps.Length, map.Length));
      log.Check(name + ": no null Breps returned", breps.All(b => b != null));

      if (map != null)
      {
        log.Check(name + ": every index is a valid input position", map.All(e => e.All(v => v >= 0 && v < curves.Count)), Rh71169.Show(map));
        // The sorted-order comparison alone would accept a repeat such as {1, 1}. The distinct
        // count rejects it, so together they require strictly ascending entries. For example, {0,
        // 2, 1} fails the first test.
        log.Check(name + ": each entry is ascending and free of duplicates", map.All(e => e.OrderBy(v => v).SequenceEqual(e) && e.Distinct().Count() == e.Length), Rh71169.Show(map));
      }
      return breps;
    }

    // ===================================================================
    // 1. Two disjoint planar loops - the simplest multi-Brep case
    // ===================================================================
    static void CheckDisjoint(Rh74782CheckLog log)
    {
      int[][] map;
      var curves = new List<Curve> { Rh71169.Rect(0, 0, 10, 10), Rh71169.Rect(20, 0, 10, 10) };

      var breps = Run(log, "1 disjoint rectangles", curves, out map);
      if (breps == null) return;

      log.Check("1: two Breps", breps.Length == 2, string.Format("got {0}", breps.Length));
      // The case-specific checks only make sense with the expected Brep count, so they are skipped
      // otherwise.
      if (breps.Length != 2) return;
      log.Check("1: one curve per Brep", map.All(e => e.Length == 1), Rh71169.Show(map));
      log.Check("1: both curves credited, to different Breps",
        map.SelectMany(e => e).OrderBy(v => v).SequenceEqual(new[] { 0, 1 }), Rh71169.Show(map));
    }

    // ===================================================================
    // 2. A rectangle with a rectangular hole
    // ===================================================================
    static void CheckHole(Rh74782CheckLog log)
    {
      int[][] map;
      var curves = new List<Curve> { Rh71169.Rect(0, 0, 10, 10), Rh71169.Rect(3, 3, 4, 4) };

      var breps = Run(log, "2 rectangle with hole", curves, out map);
      if (breps == null) return;

      log.Check("2: one Brep", breps.Length == 1, string.Format("got {0}", breps.Length));
      // The guard keeps map[0] and breps[0] below from being read when the count is wrong.
      if (breps.Length != 1) return;

      log.Check("2: outer loop and hole both listed for Brep 0", map[0].SequenceEqual(new[] { 0, 1 }), Rh71169.Show(map));
      // One face with two loops means the second curve was taken as an inner boundary rather than
      // a separate Brep.
      log.Check("2: the Brep has an inner loop", breps[0].Faces.Count == 1 && breps[0].Loops.Count == 2, string.Format("{0} face(s), {1} loop(s)", breps[0].Faces.Count, breps[0].Loops.Count));
    }

    // ===================================================================
    // 3. A rectangle given as four separate segments, joined into one loop
    // ===================================================================
    static void CheckMergedSegments(Rh74782CheckLog log)
    {
      var p0 = new Point3d(0, 0, 0);
      var p1 = new Point3d(10, 0, 0);
      var p2 = new Point3d(10, 10, 0);
      var p3 = new Point3d(0, 10, 0);

      int[][] map;
      // Consecutive segments share their end points, p1 to p2 and so on, and the last one returns
      // to p0.
      var curves = new List<Curve> { Rh71169.Seg(p0, p1), Rh71169.Seg(p1, p2), Rh71169.Seg(p2, p3), Rh71169.Seg(p3, p0) };

      var breps = Run(log, "3 four segments, one loop", curves, out map);
      if (breps == null) return;

      log.Check("3: one Brep", breps.Length == 1, string.Format("got {0}", breps.Length));
      if (breps.Length != 1) return;

      log.Check("3: all four segments listed for Brep 0", map[0].SequenceEqual(new[] { 0, 1, 2, 3 }), Rh71169.Show(map));
    }

    // ===================================================================
    // 4. A rectangle plus a stray open arc that trims nothing; the arc
    //    must not be listed.
    // ===================================================================
    static void CheckStrayOpenCurve(Rh74782CheckLog log)
    {
      // The three points define an arc through them that does not close back on itself.
      var arc = new Arc(new Point3d(40, 0, 0), new Point3d(45, 3, 0), new Point3d(50, 0, 0));

      int[][] map;
      var curves = new List<Curve> { Rh71169.Rect(0, 0, 10, 10), new ArcCurve(arc) };

      var breps = Run(log, "4 rectangle plus stray open arc", curves, out map);
      if (breps == null) return;

      // Only membership is tested here, not the Brep count, so the case passes however the
      // rectangle's Breps are split.
      var listed = map.SelectMany(e => e).ToList();
      log.Check("4: the rectangle is credited", listed.Contains(0), Rh71169.Show(map));
      log.Check("4: the open arc is listed nowhere", !listed.Contains(1), Rh71169.Show(map));
    }

    // ===================================================================
    // 5. A self-intersecting figure - the one input curve should be listed
    //    for every planar region it bounds.
    // ===================================================================
    static void CheckSelfIntersecting(Rh74782CheckLog log)
    {
      int[][] map;
      var curves = new List<Curve> { Rh71169.Bowtie() };

      var breps = Run(log, "5 self-intersecting bowtie", curves, out map);
      if (breps == null) return;

      log.Check("5: the bowtie splits into at least two Breps", breps.Length >= 2, string.Format("got {0}", breps.Length));
      // Each entry must be exactly {0}, since the single curve at position 0 bounds every region.
      log.Check("5: the input curve is listed for every region it bounds", map.All(e => e.SequenceEqual(new[] { 0 })), Rh71169.Show(map));
    }

    // ===================================================================
    // 6. Planar loops on two different planes, credited as two Breps
    // ===================================================================
    static void CheckTwoPlanes(Rh74782CheckLog log)
    {
      Curve zs = Rh71169.Rect(0, 0, 10, 10);                          // plane z=0

      Curve top = Rh71169.Rect(0, 0, 10, 10);
      // A quarter turn about the X axis through the origin lifts the rectangle out of the z=0
      // plane into a vertical plane. The shift then moves it 30 along X.
      top.Transform(Transform.Rotation(Math.PI / 2.0, Vector3d.XAxis, Point3d.Origin));
      top.Translate(new Vector3d(30, 0, 0));

      int[][] map;
      var curves = new List<Curve> { zs, top };

      var breps = Run(log, "6 rectangles on two planes", curves, out map);
      if (breps == null) return;

      log.Check("6: two Breps", breps.Length == 2, string.Format("got {0}", breps.Length));
      if (breps.Length != 2) return;
      log.Check("6: one curve per Brep", map.All(e => e.Length == 1), Rh71169.Show(map));
      log.Check("6: both credited", map.SelectMany(e => e).OrderBy(v => v).SequenceEqual(new[] { 0, 1 }), Rh71169.Show(map));
    }

    // ===================================================================
    // 7. A null curve in the input raises an ArgumentException
    // ===================================================================
    static void CheckNullRejected(Rh74782CheckLog log)
    {
      RhinoApp.WriteLine("");
      RhinoApp.WriteLine("7 null element");

      // Run is not used here because the call is expected to throw and never return a map.
      bool threw = false;
      try
      {
        int[][] map;
        Brep.CreatePlanarBrepsWithIndexMap(new Curve[] { Rh71169.Rect(0, 0, 10, 10), null }, Rh71169.Tol, out map);
      }
      catch (ArgumentException) { threw = true; }
      log.Check("7: a null curve throws ArgumentException", threw);
    }

    // ===================================================================
    // 8. The map and the geometry agree - every curve listed against a
    //    Brep lies on that Brep.
    // ===================================================================
    static void CheckMapAgreesWithGeometry(Rh74782CheckLog log)
    {
      int[][] map;
      var curves = new List<Curve> { Rh71169.Rect(0, 0, 10, 10), Rh71169.Rect(20, 0, 6, 6), Rh71169.Rect(40, 0, 4, 4) };

      var breps = Run(log, "8 map agrees with geometry", curves, out map);
      if (breps == null) return;

      bool every = true; string which = null;
      for (int i = 0; i < map.Length; i++)
        foreach (int ci in map[i])
        {
          // Each listed curve is sampled at the middle of its parameter domain.
          Point3d mid = curves[ci].PointAt(curves[ci].Domain.Mid);
          Point3d on = breps[i].ClosestPoint(mid);
          // More than 0.01 from the Brep counts as a miss. Only the last miss found is kept in
          // which, but any miss sets every to false.
          if (on.DistanceTo(mid) > 0.01) { every = false; which = string.Format("curve {0} is {1:0.###} from Brep {2}", ci, on.DistanceTo(mid), i); }
        }
      log.Check("8: each listed curve lies on the Brep listing it", every, which);
    }
  }
}
