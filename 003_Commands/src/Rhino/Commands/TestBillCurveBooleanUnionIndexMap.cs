using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Rhino.Commands
{
  /// <summary>
  /// Verifies Curve.CreateBooleanUnion(curves, tolerance, out indexMap), which reports
  /// indexMap[input index] = the index of the output curve that input ended up in.
  /// </summary>
  [CommandStyle(Style.Scriptable)]
  public class TestBillCurveBooleanUnionIndexMap : Command
  {
    public override string EnglishName => "TestBillCurveBooleanUnionIndexMap";

    /// <summary>
    /// Output curves cycle through these colours; with more than eight outputs the colours repeat.
    /// </summary>
    static readonly Color[] s_palette =
    {
      Color.Red, Color.LimeGreen, Color.DodgerBlue, Color.Orange,
      Color.Magenta, Color.Gold, Color.Cyan, Color.HotPink,
    };

    static bool Check(string name, bool pass)
    {
      RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL");
      return pass;
    }

    /// <summary>True when the map has one entry per input and every entry is a valid
    /// output index.</summary>
    static bool MapIsWellFormed(int[] map, int inputCount, int outputCount)
    {
      // Zero outputs is never well formed, because no index can be valid; an empty input with no
      // outputs fails too.
      if (map == null || map.Length != inputCount || outputCount < 1) return false;
      foreach (var idx in map)
        if (idx < 0 || idx >= outputCount) return false;
      return true;
    }

    static Curve MakeRectangle(Point3d corner, double dx, double dy)
    {
      // The rectangle is built on a plane parallel to world XY through the corner, so every test
      // case is coplanar.
      var r = new Rectangle3d(new Plane(corner, Vector3d.ZAxis), dx, dy);
      return r.ToNurbsCurve();
    }

    static Curve[] UnionDrawAndReport(RhinoDoc doc, IList<Curve> curves, double tol,
      out int[] indexMap)
    {
      // The index map is printed as returned, before any check of its length or indices.
      var result = Curve.CreateBooleanUnion(curves, tol, out indexMap);
      RhinoApp.WriteLine("  {0} input curve(s) -> {1} output curve(s)", curves.Count, result.Length);
      if (result.Length == 0)
        RhinoApp.WriteLine("  (union produced no output curves)");
      for (int i = 0; i < indexMap.Length; i++)
        RhinoApp.WriteLine("    input[{0}] -> output[{1}]", i, indexMap[i]);
      for (int i = 0; i < result.Length; i++)
      {
        var attrs = new ObjectAttributes
        {
          ColorSource = ObjectColorSource.ColorFromObject,
          ObjectColor = s_palette[i % s_palette.Length],
        };
        doc.Objects.AddCurve(result[i], attrs);
      }
      doc.Views.Redraw();
      return result;
    }

    /// <summary>Translates each curve so the test cases don't overlap in world space.</summary>
    static List<Curve> Place(double yOffset, params Curve[] curves)
    {
      var t = Transform.Translation(0, yOffset, 0);
      var list = new List<Curve>(curves.Length);
      foreach (var c in curves)
      {
        // The curves are moved in place, so the caller's curves are changed as well as the
        // returned list.
        c.Transform(t);
        list.Add(c);
      }
      return list;
    }

    /// <summary>Area centroid of a closed curve, when it lies inside that curve.</summary>
    static bool TryInteriorPoint(Curve c, Plane plane, double tol, out Point3d pt)
    {
      pt = Point3d.Unset;
      // Null means no area could be computed; that input is then left out of the interior-point
      // check.
      var amp = AreaMassProperties.Compute(c);
      if (amp == null) return false;
      var centroid = amp.Centroid;
      // A centroid can fall outside a non-convex curve, so the point is used only when it is
      // inside.
      if (c.Contains(centroid, plane, tol) != PointContainment.Inside) return false;
      pt = centroid;
      return true;
    }

    /// <summary>
    /// Runs a union and checks the mapping:
    ///   1. the map has one valid output index per input;
    ///   2. every output is either referenced by the map or nests inside a referenced output; and
    ///   3. every input's interior point is inside the output it maps to.
    /// </summary>
    static bool VerifyUnionMapping(RhinoDoc doc, string name, IList<Curve> curves, double tol,
      int expectedOutputCount=-1)
    {
      RhinoApp.WriteLine("{0}:", name);
      int[] map;
      var result=UnionDrawAndReport(doc, curves, tol, out map);
      // With no output, the inputs are examined for self-intersections or a missing planar region
      // to explain the failure.
      if (result.Length == 0)
      {
        // Report why each input may have spoiled the union.
        for (int i = 0; i < curves.Count; i++)
        {
          var events = Intersection.CurveSelf(curves[i], tol);
          int selfCount = events == null ? 0 : events.Count;
          var breps = Brep.CreatePlanarBreps(curves[i], tol);
          int brepCount = breps == null ? 0 : breps.Length;
          string note = "";
          if (brepCount == 0)
            note = "  <-- cannot make a planar region";
          else if (selfCount > 0)
            note = "  <-- self-intersecting: corrupts the region boolean, zeroing the whole union";
          RhinoApp.WriteLine(string.Format("    input[{0}] closed={1} selfIntersections={2} planarBreps={3}{4}",
            i, curves[i].IsClosed, selfCount, brepCount, note));
        }
        // An empty result fails only when outputs were expected; the interactive run passes with
        // nothing checked.
        if (expectedOutputCount > 0)
          return Check(string.Format("returns {0} output curve(s)",expectedOutputCount), false);
        RhinoApp.WriteLine("  union produced no output for this selection; nothing to verify");
        return true;
      }

      var checkMap = true;
      // A negative expected count, the default, skips the count check.
      if (expectedOutputCount >= 0)
        checkMap &= Check(string.Format("returns {0} output curve(s)",expectedOutputCount), result.Length == expectedOutputCount);

      var wellFormed = MapIsWellFormed(map, curves.Count, result.Length);
      checkMap &= Check("map well-formed (length + indices in range)", wellFormed);
      // The later checks index result with map values, so they must not run on a malformed map.
      if (!wellFormed)
        return checkMap;

      Plane plane0;
      // The first input's plane is used for every containment test; world XY is the fallback.
      if (!curves[0].TryGetPlane(out plane0, tol))
        plane0 = Plane.WorldXY;
      var referencedIdx = new HashSet<int>(map);
      var allReachable = true;
      for (int i = 0; i < result.Length && allReachable; i++)
      {
        // An output named in the map needs no parent. Any other output's start point must lie
        // inside a referenced output.
        if (referencedIdx.Contains(i)) continue;
        // An output the map doesn't reference must be a hole nested inside a referenced output.
        var start = result[i].PointAtStart;
        var anyParent = false;
        foreach (var p in referencedIdx)
          if (result[p].Contains(start, plane0, tol) == PointContainment.Inside) { anyParent = true; break; }
        if (!anyParent)
        {
          RhinoApp.WriteLine("    output[{0}] is neither referenced nor a hole of a referenced outer", i);
          allReachable = false;
        }
      }
      checkMap &= Check("every output is referenced or nests as a hole of a referenced outer", allReachable);

      // Every input's interior must land inside the output it maps to.
      var allInside = true;
      var anyChecked = false;
      for (int i = 0; i < curves.Count; i++)
      {
        if (!TryInteriorPoint(curves[i], plane0, tol, out var interior)) continue;
        anyChecked = true;
        if (result[map[i]].Contains(interior, plane0, tol) != PointContainment.Inside)
        {
          RhinoApp.WriteLine("    input[{0}] interior is NOT inside its mapped output[{1}]", i, map[i]);
          allInside = false;
        }
      }
      // If no input gave an interior point, this check is left out instead of passing with nothing
      // tested.
      if (anyChecked)
        checkMap &= Check("each input's interior lies within its mapped output", allInside);
      return checkMap;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var tol = doc.ModelAbsoluteTolerance;
      // Tolerance is never below SqrtEpsilon, so a zero or tiny document tolerance still gives a
      // usable tolerance.
      if (tol < RhinoMath.SqrtEpsilon)
        tol = RhinoMath.SqrtEpsilon;

      RhinoApp.WriteLine("{0}:", EnglishName);
      var pass = true;

      // --- Case 1: two circles that merge into a single union region.
      {
        var c1 = new Circle(new Point3d(0, 0, 0), 2.0).ToNurbsCurve();
        var c2 = new Circle(new Point3d(3, 0, 0), 2.0).ToNurbsCurve();
        var list = Place(0, c1, c2);
        // Centres 3 apart with radius 2 overlap by 1, so one output is expected.
        pass &= VerifyUnionMapping(doc, "Two overlapping circles (merge to one)", list, tol,1);
      }

      // --- Case 2: one circle nested inside another coplanar circle.
      {
        var c1 = new Circle(new Point3d(0, 0, 0), 5.0).ToNurbsCurve();
        var c2 = new Circle(new Point3d(0, 0, 0), 1.0).ToNurbsCurve();
        var list = Place(15, c1, c2);
        pass &= VerifyUnionMapping(doc, "Small circle nested in a large circle (merge to one)", list, tol,1);
      }

      // --- Case 3: two overlapping circles plus a disjoint one.
      {
        var c1 = new Circle(new Point3d(0, 0, 0), 2.0).ToNurbsCurve();
        var c2 = new Circle(new Point3d(3, 0, 0), 2.0).ToNurbsCurve();
        var c3 = new Circle(new Point3d(10, 0, 0), 1.0).ToNurbsCurve();
        var list = Place(30, c1, c2, c3);
        // The third circle, centred at 10 with radius 1, is far from the other two, so two outputs
        // are expected.
        pass &= VerifyUnionMapping(doc, "Two overlapping + one disjoint circle", list, tol,2);
      }

      // --- Case 4: 2, 3, 5 and 8 disjoint side-by-side rectangles, each kept as its own output.
      {
        int[] counts={2,3,5,8};
        for (int n = 0; n < counts.Length; n++)
        {
          var rectCount=counts[n];
          var rects = new Curve[rectCount];
          for (int i = 0; i < rectCount; i++)
            rects[i] = MakeRectangle(new Point3d(3*i, 0, 0), 1, 1);
          // Each count gets its own row 6 units further down: y = -15, -21, -27, -33.
          pass &= VerifyUnionMapping(doc, string.Format("{0} disjoint rectangles",rectCount), Place(-15-6*n, rects), tol,rectCount);
        }
      }

      // --- Interactive part: union whatever coplanar closed curves are selected.
      if (mode != RunMode.Scripted)
      {
        var go = new GetObject();
        go.SetCommandPrompt("Select coplanar closed curves to union (or press Enter to finish)");
        go.GeometryFilter = ObjectType.Curve;
        go.AcceptNothing(true);
        // At least two curves are required; Enter with nothing selected skips the interactive
        // part.
        var getRc = go.GetMultiple(2, 0);
        if (getRc == GetResult.Object && go.ObjectCount>=2)
        {
          var list = new List<Curve>();
          var skipped = 0;
          for (int i = 0; i < go.ObjectCount; i++)
          {
            var c = go.Object(i).Curve();
            if (IsUnionableClosedPlanarCurve(c, tol))
              list.Add(c);
            else if (c != null) skipped++;
          }
          if (skipped > 0)
            RhinoApp.WriteLine("Skipped {0} curve(s) that can't be unioned (open, non-planar, or self-intersecting).", skipped);
          if (list.Count < 1)
            RhinoApp.WriteLine("No usable curves selected; nothing to union.");
          else
            pass &= VerifyUnionMapping(doc, "Selected curves", list, tol);
        }
      }

      RhinoApp.WriteLine("{0}: {1}", EnglishName, pass ? "ALL PASS" : "FAILED");
      return pass ? Result.Success : Result.Failure;
    }

    /// <summary>Closed, not self-intersecting, and bounds exactly one planar face.</summary>
    static bool IsUnionableClosedPlanarCurve(Curve c, double tol)
    {
      if (c == null || !c.IsClosed) return false;
      var events = Intersection.CurveSelf(c, tol);
      if (events != null && events.Count > 0) return false;
      var breps = Brep.CreatePlanarBreps(c, tol);
      // Exactly one planar brep is required; a curve giving none or several is rejected.
      return breps != null && breps.Length == 1;
    }
  }
}
