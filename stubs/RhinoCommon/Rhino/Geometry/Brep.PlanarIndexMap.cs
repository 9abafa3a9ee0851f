// Stand-in for the host's planar breps from curves with the map of which input curves bound each result; faces with holes.
using System;
using System.Collections.Generic;
using System.Linq;
using Clipper2Lib;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    // Faces made with holes: the face's outer polygon and its holes (the face polygon itself runs round the outer
    // polygon and, along a slit, round each hole, so areas, edges and closest points see the holes).
    Dictionary<int, (List<Point3d> Outer, List<List<Point3d>> Holes)> m_face_holes;
    internal List<Point3d> OuterOf(int face) { return m_face_holes != null && m_face_holes.TryGetValue(face, out var f) ? f.Outer : null; }
    internal IEnumerable<List<Point3d>> HolesOf(int face) { return m_face_holes != null && m_face_holes.TryGetValue(face, out var f) ? f.Holes : Enumerable.Empty<List<Point3d>>(); }

    /// <summary>
    /// Planar breps bounded by the curves: open curves that meet end to end make loops; on each plane the loops bound
    /// regions (a loop inside another makes a hole, a self-intersecting loop several regions). indexMap gives, for each
    /// brep, the ascending indices of the input curves on its boundary; curves that bound nothing are listed nowhere.
    /// Null (and a null map) when no brep is made; ArgumentException for a null curve.
    /// </summary>
    public static Brep[] CreatePlanarBrepsWithIndexMap(IEnumerable<Curve> inputLoops, double tolerance, out int[][] indexMap)
    {
      indexMap = null;
      var curves = inputLoops?.ToList() ?? throw new ArgumentNullException(nameof(inputLoops));
      if (curves.Any(c => c == null)) throw new ArgumentException("The input holds a null curve.", nameof(inputLoops));
      tolerance = Math.Max(tolerance, RhinoMath.ZeroTolerance);

      // Loops: closed curves, and chains of open curves that close.
      var loops = new List<(List<Point3d> Points, List<int> Curves)>();
      var open = new List<(List<Point3d> Points, List<int> Curves)>();
      for (int i = 0; i < curves.Count; i++)
      {
        var points = Polygon(curves[i], tolerance);
        if (points.Count < 2) continue;
        if (curves[i].IsClosed) { if (points.Count >= 3) loops.Add((points, new List<int> { i })); }
        else open.Add((points, new List<int> { i }));
      }
      for (bool joined = true; joined;)
      {
        joined = false;
        for (int a = 0; a < open.Count && !joined; a++)
          for (int b = 0; b < open.Count && !joined; b++)
          {
            if (a == b) continue;
            var p = open[a].Points; var q = open[b].Points;
            List<Point3d> chain = null;
            if (p[p.Count - 1].DistanceTo(q[0]) <= tolerance) chain = p.Concat(q.Skip(1)).ToList();
            else if (p[p.Count - 1].DistanceTo(q[q.Count - 1]) <= tolerance) chain = p.Concat(Enumerable.Reverse(q).Skip(1)).ToList();
            if (chain == null) continue;
            var merged = (chain, open[a].Curves.Concat(open[b].Curves).ToList());
            open.RemoveAt(Math.Max(a, b)); open.RemoveAt(Math.Min(a, b));
            open.Add(merged);
            joined = true;
          }
        for (int k = open.Count - 1; k >= 0; k--)
        {
          var p = open[k].Points;
          if (p.Count >= 4 && p[0].DistanceTo(p[p.Count - 1]) <= tolerance) { loops.Add((p.Take(p.Count - 1).ToList(), open[k].Curves)); open.RemoveAt(k); joined = true; }
        }
      }

      // Loops on one plane together.
      var planes = new List<(Plane Plane, List<int> Loops)>();
      for (int l = 0; l < loops.Count; l++)
      {
        if (Plane.FitPlaneToPoints(loops[l].Points, out Plane plane, out double deviation) != PlaneFitResult.Success || deviation > tolerance) continue;
        var group = planes.FindIndex(g => Math.Abs(Math.Abs(g.Plane.ZAxis * plane.ZAxis) - 1) <= RhinoMath.SqrtEpsilon && loops[l].Points.All(q => Math.Abs(g.Plane.DistanceTo(q)) <= tolerance));
        if (group < 0) planes.Add((plane, new List<int> { l })); else planes[group].Loops.Add(l);
      }

      var breps = new List<Brep>();
      var map = new List<int[]>();
      foreach (var (plane, members) in planes)
      {
        var paths = new PathsD();
        foreach (int l in members)
          paths.Add(new PathD(loops[l].Points.Select(q => { plane.ClosestParameter(q, out double x, out double y); return new PointD(x, y); })));
        var clipper = new ClipperD(Precision(tolerance));
        clipper.AddSubject(paths);
        var tree = new PolyTreeD();
        clipper.Execute(ClipType.Union, FillRule.EvenOdd, tree);
        foreach (var (outer, holes) in Regions(tree))
        {
          var brep = new Brep(new[] { Keyhole(outer, holes).Select(q => plane.PointAt(q.x, q.y)) });
          if (holes.Count > 0)
            brep.m_face_holes = new Dictionary<int, (List<Point3d>, List<List<Point3d>>)>
            {
              [0] = (outer.Select(q => plane.PointAt(q.x, q.y)).ToList(), holes.Select(h => h.Select(q => plane.PointAt(q.x, q.y)).ToList()).ToList())
            };
          // The curves of the loops that have a corner on the region's outline.
          var outlines = new[] { outer }.Concat(holes).ToList();
          var listed = members.Where(l => paths[members.IndexOf(l)].Any(q => outlines.Any(o => OnOutline(q, o, tolerance))))
            .SelectMany(l => loops[l].Curves).Distinct().OrderBy(i => i).ToArray();
          breps.Add(brep);
          map.Add(listed);
        }
      }
      if (breps.Count == 0) return null;
      indexMap = map.ToArray();
      return breps.ToArray();
    }

    // The curve's corners (a polyline's points, else points along it), without a closing repeat.
    static List<Point3d> Polygon(Curve curve, double tolerance)
    {
      List<Point3d> points;
      if (curve.TryGetPolyline(out Polyline pl)) points = pl.ToList();
      else
      {
        var d = curve.Domain;
        int n = curve is LineCurve ? 1 : 64;
        points = Enumerable.Range(0, n + 1).Select(i => curve.PointAt(d.ParameterAt((double)i / n))).ToList();
      }
      if (curve.IsClosed && points.Count > 1 && points[0].DistanceTo(points[points.Count - 1]) <= tolerance) points.RemoveAt(points.Count - 1);
      return points;
    }

    // Each filled outline of the tree with the holes directly inside it (islands in holes are regions of their own).
    static IEnumerable<(PathD Outer, List<PathD> Holes)> Regions(PolyPathD node)
    {
      for (int i = 0; i < node.Count; i++)
      {
        var child = node[i];
        if (child.IsHole) { foreach (var r in Regions(child)) yield return r; continue; }
        var holes = new List<PathD>();
        for (int k = 0; k < child.Count; k++) holes.Add(child[k].Polygon);
        if (child.Polygon.Count >= 3) yield return (child.Polygon, holes);
        for (int k = 0; k < child.Count; k++) foreach (var r in Regions(child[k])) yield return r;
      }
    }

    // One polygon running round the outline and, along a slit from the nearest outline corner it can see, round each hole.
    static List<PointD> Keyhole(PathD outer, List<PathD> holes)
    {
      var ring = outer.ToList();
      if (Clipper.Area(outer) < 0) ring.Reverse();
      foreach (var hole in holes.OrderByDescending(h => h.Max(q => q.x)))
      {
        var inner = hole.ToList();
        if (Clipper.Area(hole) > 0) inner.Reverse();
        int hi = inner.IndexOf(inner.OrderByDescending(q => q.x).First());
        var from = inner[hi];
        int best = -1; double bestDistance = double.MaxValue;
        for (int k = 0; k < ring.Count; k++)
        {
          double d = Math.Sqrt((ring[k].x - from.x) * (ring[k].x - from.x) + (ring[k].y - from.y) * (ring[k].y - from.y));
          if (d >= bestDistance || Crosses(from, ring[k], ring) || Crosses(from, ring[k], inner)) continue;
          best = k; bestDistance = d;
        }
        if (best < 0) best = 0;
        var spliced = ring.Take(best + 1).ToList();
        for (int k = 0; k <= inner.Count; k++) spliced.Add(inner[(hi + k) % inner.Count]);
        spliced.Add(ring[best]);
        spliced.AddRange(ring.Skip(best + 1));
        ring = spliced;
      }
      return ring;
    }

    // Whether the segment a-b crosses an edge of the polygon away from its own ends.
    static bool Crosses(PointD a, PointD b, List<PointD> polygon)
    {
      double Cross(PointD o, PointD p, PointD q) { return (p.x - o.x) * (q.y - o.y) - (p.y - o.y) * (q.x - o.x); }
      for (int i = 0; i < polygon.Count; i++)
      {
        var c = polygon[i]; var d = polygon[(i + 1) % polygon.Count];
        if (Same(c, a) || Same(c, b) || Same(d, a) || Same(d, b)) continue;
        double d1 = Cross(a, b, c), d2 = Cross(a, b, d), d3 = Cross(c, d, a), d4 = Cross(c, d, b);
        if (((d1 > 0 && d2 < 0) || (d1 < 0 && d2 > 0)) && ((d3 > 0 && d4 < 0) || (d3 < 0 && d4 > 0))) return true;
      }
      return false;
    }
    static bool Same(PointD p, PointD q) { return p.x == q.x && p.y == q.y; }

    static bool OnOutline(PointD p, PathD outline, double tolerance)
    {
      for (int i = 0; i < outline.Count; i++)
      {
        var a = outline[i]; var b = outline[(i + 1) % outline.Count];
        double dx = b.x - a.x, dy = b.y - a.y, len = dx * dx + dy * dy;
        double t = len > 0 ? Math.Max(0, Math.Min(1, ((p.x - a.x) * dx + (p.y - a.y) * dy) / len)) : 0;
        double ex = a.x + t * dx - p.x, ey = a.y + t * dy - p.y;
        if (ex * ex + ey * ey <= tolerance * tolerance * 100) return true;
      }
      return false;
    }
  }
}
