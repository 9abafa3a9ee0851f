// Stand-in for the host's triangle value type, with the smallest triangle enclosing planar points.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public struct Triangle3d
  {
    public Triangle3d(Point3d a, Point3d b, Point3d c) { A = a; B = b; C = c; }

    public Point3d A { get; set; }
    public Point3d B { get; set; }
    public Point3d C { get; set; }

    public double Area => 0.5 * Vector3d.CrossProduct(B - A, C - A).Length;

    /// <summary>The closed outline A, B, C, A.</summary>
    public Polyline ToPolyline() { return new Polyline(new[] { A, B, C, A }); }

    /// <summary>
    /// The triangle of least area holding all the points (in the world XY plane). Its sides are three
    /// supporting lines of the points' convex hull; the search runs over the directions of two of
    /// them, with the third flush with a hull edge (the smallest triangle always has a flush side).
    /// False with fewer than three points off one line.
    /// </summary>
    public static bool TrySmallestEnclosingTriangle(IEnumerable<Point2d> points, double tolerance, out Triangle3d triangle)
    {
      triangle = new Triangle3d();
      var all = points?.ToArray() ?? new Point2d[0];
      var hull = PolylineCurve.ConvexHull2dIndices(all, Math.Max(tolerance, RhinoMath.ZeroTolerance)).Select(k => all[k]).ToList();
      if (hull.Count < 3) return false;

      // Outward normal angles of the hull edges: the directions where a supporting line is flush.
      int n = hull.Count;
      var edgeAngles = new double[n];
      for (int i = 0; i < n; i++)
      {
        var d = hull[(i + 1) % n] - hull[i];
        edgeAngles[i] = Math.Atan2(-d.X, d.Y);
      }

      Func<double, double> support = psi =>
      {
        double cx = Math.Cos(psi), cy = Math.Sin(psi), h = double.MinValue;
        foreach (var p in hull) h = Math.Max(h, cx * p.X + cy * p.Y);
        return h;
      };

      double bestArea = double.MaxValue;
      Point2d[] best = null;
      const int samples = 72;
      foreach (var a in edgeAngles)
      {
        double ha = support(a);
        // Candidate directions of the other two sides: uniform samples and the flush directions.
        var candidates = Enumerable.Range(1, samples - 1).Select(k => a + 2 * Math.PI * k / samples)
          .Concat(edgeAngles.Select(e => a + Mod2Pi(e - a))).Where(x => x > a && x < a + 2 * Math.PI).Distinct().OrderBy(x => x).ToArray();

        Func<double, double, Point2d[]> triangleOf = (b, c) =>
        {
          // Each gap between consecutive side normals must be less than half a turn to close a triangle.
          if (b - a <= 0 || b - a >= Math.PI || c - b <= 0 || c - b >= Math.PI || a + 2 * Math.PI - c >= Math.PI) return null;
          double hb = support(b), hc = support(c);
          var pab = Meet(a, ha, b, hb);
          var pbc = Meet(b, hb, c, hc);
          var pca = Meet(c, hc, a, ha);
          if (pab == null || pbc == null || pca == null) return null;
          return new[] { pca.Value, pab.Value, pbc.Value };
        };

        double localBest = double.MaxValue, bb = 0, bc = 0;
        foreach (var b in candidates)
          foreach (var c in candidates)
          {
            var t = triangleOf(b, c);
            if (t == null) continue;
            double area = AreaOf(t);
            if (area < localBest) { localBest = area; bb = b; bc = c; }
          }
        if (localBest == double.MaxValue) continue;

        // Pattern search around the best sample.
        for (double step = 2 * Math.PI / samples; step > 1e-12; )
        {
          bool moved = false;
          foreach (var (db, dc) in new[] { (step, 0.0), (-step, 0.0), (0.0, step), (0.0, -step), (step, step), (-step, -step), (step, -step), (-step, step) })
          {
            var t = triangleOf(bb + db, bc + dc);
            if (t == null) continue;
            double area = AreaOf(t);
            if (area < localBest - 1e-15 * Math.Max(1.0, localBest)) { localBest = area; bb += db; bc += dc; moved = true; break; }
          }
          if (!moved) step *= 0.5;
        }

        if (localBest < bestArea)
        {
          bestArea = localBest;
          best = triangleOf(bb, bc);
        }
      }

      if (best == null) return false;
      triangle = new Triangle3d(new Point3d(best[0].X, best[0].Y, 0), new Point3d(best[1].X, best[1].Y, 0), new Point3d(best[2].X, best[2].Y, 0));
      return true;
    }

    static double Mod2Pi(double x)
    {
      x %= 2 * Math.PI;
      return x < 0 ? x + 2 * Math.PI : x;
    }

    static double AreaOf(Point2d[] t)
    {
      return 0.5 * Math.Abs((t[1].X - t[0].X) * (t[2].Y - t[0].Y) - (t[2].X - t[0].X) * (t[1].Y - t[0].Y));
    }

    /// <summary>The meeting point of the lines cos(p)x + sin(p)y = h.</summary>
    static Point2d? Meet(double p, double hp, double q, double hq)
    {
      double a1 = Math.Cos(p), b1 = Math.Sin(p), a2 = Math.Cos(q), b2 = Math.Sin(q);
      double det = a1 * b2 - a2 * b1;
      if (Math.Abs(det) < 1e-14) return null;
      return new Point2d((hp * b2 - hq * b1) / det, (a1 * hq - a2 * hp) / det);
    }
  }
}
