// Stand-in for the host's intersection functions: lines with planes, lines and boxes.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Intersect
{
  /// <summary>
  /// Approximates the library's intersection functions with sampling and plain geometry: curves are
  /// tested at a fixed count of sample points or chords, with crossings refined by bisection or
  /// closest-point steps; meshes are tested triangle by triangle, and breps through their faces'
  /// corner points. Rhino works on the exact curves and surfaces, so a crossing that falls between
  /// two samples can be missed here where Rhino would report it.
  /// </summary>
  public static class Intersection
  {
    /// <summary>
    /// The factor by which callers scale the document's absolute tolerance for mesh sections: the
    /// segment ends of neighbouring triangles meet to rounding, while mesh vertices may lie closer
    /// together than the document tolerance, so the ends are joined within a hundredth of it.
    /// </summary>
    public const double MeshIntersectionsTolerancesCoefficient = 0.01;
    /// <summary>The mesh's section by the plane, joined into polylines.</summary>
    public static Polyline[] MeshPlane(Mesh mesh, MeshIntersectionCache cache, Plane plane, double tolerance)
    {
      return MeshPlane(mesh, cache, plane, tolerance, true);
    }
    /// <summary>The parameter on the (infinite) line where it meets the plane; false when parallel.</summary>
    /// <summary>
    /// The points where the polyline passes through the mesh's triangles (quads as two), in order
    /// along the polyline, with the index of the face each lies on.
    /// </summary>
    public static Point3d[] MeshPolyline(Mesh mesh, PolylineCurve curve, out int[] faceIds)
    {
      var points = new List<Point3d>();
      var faces = new List<int>();
      faceIds = new int[0];
      if (mesh == null || curve == null || !curve.TryGetPolyline(out Polyline pl)) return new Point3d[0];
      for (int s = 0; s + 1 < pl.Count; s++)
      {
        Point3d p0 = pl[s], p1 = pl[s + 1];
        var hits = new List<(double t, Point3d p, int f)>();
        for (int fi = 0; fi < mesh.m_faces.Count; fi++)
        {
          var f = mesh.m_faces[fi];
          var corners = f.IsQuad ? new[] { (f.A, f.B, f.C), (f.A, f.C, f.D) } : new[] { (f.A, f.B, f.C) };
          foreach (var (a, b, c) in corners)
          {
            if (SegmentTriangle(p0, p1, mesh.m_vertices[a], mesh.m_vertices[b], mesh.m_vertices[c], out double t))
            {
              // a point on the segment's start was already found at the end of the previous one
              if (s > 0 && t < 1e-12) continue;
              hits.Add((t, p0 + (p1 - p0) * t, fi));
              break;
            }
          }
        }
        foreach (var h in hits.OrderBy(h => h.t)) { points.Add(h.p); faces.Add(h.f); }
      }
      faceIds = faces.ToArray();
      return points.ToArray();
    }
    /// <summary>
    /// The mesh's section by the plane: each triangle (quads as two) crossing the plane gives one
    /// segment; with joinPolylines the segments are chained end to end (within tolerance) into polylines.
    /// </summary>
    public static Polyline[] MeshPlane(Mesh mesh, MeshIntersectionCache cache, Plane plane, double tolerance, bool joinPolylines)
    {
      if (mesh == null || !plane.IsValid) return null;
      var segs = new List<Line>();
      var v = mesh.m_vertices;
      var d = v.Select(p => plane.DistanceTo(p)).ToList();
      foreach (var f in mesh.m_faces)
      {
        var tris = f.IsQuad ? new[] { new[] { f.A, f.B, f.C }, new[] { f.A, f.C, f.D } } : new[] { new[] { f.A, f.B, f.C } };
        foreach (var t in tris)
        {
          // a vertex on the plane counts as below it, so every crossing triangle has exactly two crossing edges
          var pts = new List<Point3d>();
          for (int i = 0; i < 3; i++)
          {
            int a = t[i], b = t[(i + 1) % 3];
            if ((d[a] > 0) != (d[b] > 0))
              pts.Add(v[a] + (v[b] - v[a]) * (d[a] / (d[a] - d[b])));
          }
          if (pts.Count == 2 && pts[0].DistanceTo(pts[1]) > 0) segs.Add(new Line(pts[0], pts[1]));
        }
      }
      if (!joinPolylines) return segs.Select(l => new Polyline(new[] { l.From, l.To })).ToArray();
      var result = new List<Polyline>();
      var used = new bool[segs.Count];
      for (int s0 = 0; s0 < segs.Count; s0++)
      {
        if (used[s0]) continue;
        used[s0] = true;
        var pl = new List<Point3d> { segs[s0].From, segs[s0].To };
        for (int end = 0; end < 2; end++)
        {
          bool grown = true;
          while (grown)
          {
            grown = false;
            var tip = pl[pl.Count - 1];
            if (pl.Count > 2 && tip.DistanceTo(pl[0]) <= tolerance) break; // closed
            for (int i = 0; i < segs.Count; i++)
            {
              if (used[i]) continue;
              Point3d next;
              if (segs[i].From.DistanceTo(tip) <= tolerance) next = segs[i].To;
              else if (segs[i].To.DistanceTo(tip) <= tolerance) next = segs[i].From;
              else continue;
              used[i] = true; pl.Add(next); grown = true; break;
            }
          }
          if (end == 0 && !(pl.Count > 2 && pl[pl.Count - 1].DistanceTo(pl[0]) <= tolerance)) pl.Reverse();
          else break;
        }
        if (pl.Count > 2 && pl[pl.Count - 1].DistanceTo(pl[0]) <= tolerance) pl[pl.Count - 1] = pl[0];
        result.Add(new Polyline(pl));
      }
      return result.ToArray();
    }
    /// <summary>The ray parameter of the first hit on the mesh's triangles (quads as two); negative when the ray misses.</summary>
    public static double MeshRay(Mesh mesh, Ray3d ray)
    {
      double best = -1;
      if (mesh == null || ray.Direction.IsZero) return best;
      // a segment long enough to pass the whole mesh, measured in ray parameters
      double reach = (mesh.GetBoundingBox(false).Diagonal.Length + ray.Position.DistanceTo(mesh.GetBoundingBox(false).Center)) / ray.Direction.Length + 1;
      Point3d p0 = ray.Position, p1 = ray.PointAt(reach);
      foreach (var f in mesh.m_faces)
      {
        var corners = f.IsQuad ? new[] { (f.A, f.B, f.C), (f.A, f.C, f.D) } : new[] { (f.A, f.B, f.C) };
        foreach (var (a, b, c) in corners)
          if (SegmentTriangle(p0, p1, mesh.m_vertices[a], mesh.m_vertices[b], mesh.m_vertices[c], out double t) && (best < 0 || t * reach < best))
            best = t * reach;
      }
      return best;
    }
    static bool SegmentTriangle(Point3d p0, Point3d p1, Point3d a, Point3d b, Point3d c, out double t)
    {
      t = 0;
      Vector3d dir = p1 - p0, e1 = b - a, e2 = c - a;
      var h = Vector3d.CrossProduct(dir, e2);
      double det = e1 * h;
      if (Math.Abs(det) < 1e-14) return false;
      double inv = 1.0 / det;
      var s = p0 - a;
      double u = inv * (s * h);
      if (u < -1e-12 || u > 1 + 1e-12) return false;
      var q = Vector3d.CrossProduct(s, e1);
      double v = inv * (dir * q);
      if (v < -1e-12 || u + v > 1 + 1e-12) return false;
      t = inv * (e2 * q);
      return t >= -1e-12 && t <= 1 + 1e-12;
    }
    public static bool LinePlane(Line line, Plane plane, out double lineParameter)
    {
      lineParameter = 0;
      var n = plane.ZAxis;
      var d = line.To - line.From;
      double denom = n * d;
      if (Math.Abs(denom) <= RhinoMath.ZeroTolerance * Math.Max(1.0, d.Length)) return false;
      lineParameter = (n * (plane.Origin - line.From)) / denom;
      return true;
    }

    /// <summary>Points where the (infinite) line meets the sphere.</summary>
    public static LineSphereIntersection LineSphere(Line line, Sphere sphere, out Point3d intersectionPoint1, out Point3d intersectionPoint2)
    {
      intersectionPoint1 = intersectionPoint2 = Point3d.Unset;
      var d = line.To - line.From; var f = line.From - sphere.Center;
      double a = d * d, b = 2 * (f * d), c = f * f - sphere.Radius * sphere.Radius;
      if (a <= 0) return LineSphereIntersection.None;
      double disc = b * b - 4 * a * c;
      double tol = RhinoMath.SqrtEpsilon * Math.Max(1.0, b * b);
      if (disc < -tol) { intersectionPoint1 = intersectionPoint2 = line.PointAt(-b / (2 * a)); return LineSphereIntersection.None; }
      if (Math.Abs(disc) <= tol) { intersectionPoint1 = intersectionPoint2 = line.PointAt(-b / (2 * a)); return LineSphereIntersection.Single; }
      double s = Math.Sqrt(disc);
      intersectionPoint1 = line.PointAt((-b - s) / (2 * a)); intersectionPoint2 = line.PointAt((-b + s) / (2 * a));
      return LineSphereIntersection.Multiple;
    }
    /// <summary>The circle (or touching point) where two spheres meet.</summary>
    public static SphereSphereIntersection SphereSphere(Sphere sphereA, Sphere sphereB, out Circle intersectionCircle)
    {
      intersectionCircle = Circle.Unset;
      var v = sphereB.Center - sphereA.Center;
      double d = v.Length, r1 = sphereA.Radius, r2 = sphereB.Radius;
      if (d <= RhinoMath.ZeroTolerance) return Math.Abs(r1 - r2) <= RhinoMath.ZeroTolerance ? SphereSphereIntersection.Overlap : SphereSphereIntersection.None;
      if (d > r1 + r2 + RhinoMath.ZeroTolerance || d < Math.Abs(r1 - r2) - RhinoMath.ZeroTolerance) return SphereSphereIntersection.None;
      double x = (d * d - r2 * r2 + r1 * r1) / (2 * d);
      double h2 = r1 * r1 - x * x;
      v.Unitize();
      var center = sphereA.Center + v * x;
      if (h2 <= RhinoMath.ZeroTolerance) { intersectionCircle = new Circle(new Plane(center, v), 0); return SphereSphereIntersection.Point; }
      intersectionCircle = new Circle(new Plane(center, v), Math.Sqrt(h2));
      return SphereSphereIntersection.Circle;
    }
    /// <summary>Where the curve crosses the brep's planar faces (curve parameters, in order); other faces are not modelled.</summary>
    public static bool CurveBrep(Curve curve, Brep brep, double tolerance, double angleTolerance, out double[] t)
    {
      t = new double[0];
      if (curve == null || brep == null) return false;
      var found = new System.Collections.Generic.List<double>();
      foreach (var face in brep.Faces)
      {
        if (!face.TryGetPlane(out Plane plane, tolerance)) continue;
        var events = CurvePlane(curve, plane, tolerance);
        if (events == null) continue;
        foreach (var e in events)
        {
          if (!face.ClosestPoint(e.PointA, out double u, out double v)) continue;
          if (face.IsPointOnFace(u, v) == PointFaceRelation.Exterior) continue;
          if (found.Exists(x => curve.PointAt(x).DistanceTo(e.PointA) <= tolerance)) continue;
          found.Add(e.ParameterA);
        }
      }
      found.Sort();
      t = found.ToArray();
      return true;
    }
    /// <summary>Where the curve crosses the plane: sign changes of the sampled distance, refined by bisection; a stretch lying on the plane is one overlap.</summary>
    public static CurveIntersections CurvePlane(Curve curve, Plane plane, double tolerance)
    {
      if (curve == null || !plane.IsValid) return null;
      var d = curve.Domain;
      // Sign changes are looked for only between 513 evenly spaced parameters, so a curve that
      // crosses the plane twice between two neighbouring samples gives no event here, while Rhino
      // finds both crossings on the curve itself.
      const int n = 512;
      var events = new System.Collections.Generic.List<IntersectionEvent>();
      // A run of samples lying on the plane is one overlap; a lone sample on it is a point. Its ends
      // are bisected to where the curve leaves the plane by more than the run's own samples do.
      double runStart = double.NaN, runEnd = double.NaN, runOff = double.NaN, runGap = 0;
      System.Func<double, double, double> edge = (off, at) =>
      {
        double limit = Math.Min(tolerance, 2 * runGap + RhinoMath.SqrtEpsilon);
        for (int k = 0; k < 60; k++) { double m = 0.5 * (off + at); if (Math.Abs(plane.DistanceTo(curve.PointAt(m))) <= limit) at = m; else off = m; }
        return at;
      };
      System.Action<double> close = off =>
      {
        if (double.IsNaN(runStart)) return;
        if (runEnd > runStart) AddOverlap(events, curve, double.IsNaN(runOff) ? runStart : edge(runOff, runStart), double.IsNaN(off) ? runEnd : edge(off, runEnd), plane);
        else Add(events, curve, runStart, plane);
        runStart = runEnd = double.NaN; runGap = 0;
      };
      double prevT = d.T0, prevD = plane.DistanceTo(curve.PointAt(prevT));
      if (Math.Abs(prevD) <= tolerance) { runStart = runEnd = prevT; runGap = Math.Abs(prevD); }
      for (int i = 1; i <= n; i++)
      {
        double t = d.ParameterAt((double)i / n), dist = plane.DistanceTo(curve.PointAt(t));
        if (Math.Abs(dist) <= tolerance)
        {
          if (double.IsNaN(runStart)) { runStart = t; runOff = prevT; }
          runEnd = t; runGap = Math.Max(runGap, Math.Abs(dist));
        }
        else if (!double.IsNaN(runStart)) close(t);
        else if (prevD * dist < 0)
        {
          double a = prevT, b = t, da = prevD;
          for (int k = 0; k < 60; k++) { double m = 0.5 * (a + b), dm = plane.DistanceTo(curve.PointAt(m)); if (da * dm <= 0) b = m; else { a = m; da = dm; } }
          Add(events, curve, 0.5 * (a + b), plane);
        }
        prevT = t; prevD = dist;
      }
      close(double.NaN);
      return new CurveIntersections(events);
    }
    /// <summary>Points where the curve crosses the surface: sign changes of the distance along the surface normal between curve samples, refined by bisection, kept where the foot point lies on the surface (and, for a face, inside it).</summary>
    public static CurveIntersections CurveSurface(Curve curve, Surface surface, double tolerance, double overlapTolerance)
    {
      if (curve == null || surface == null) return null;
      var d = curve.Domain;
      // The overlapTolerance argument is never read, and a stretch of curve lying on the surface
      // gives only a point at the sample where it first comes within tolerance, while Rhino
      // reports such a stretch as an overlap event.
      const int n = 256;
      double tol = Math.Max(tolerance, RhinoMath.ZeroTolerance);
      System.Func<double, double> signed = t =>
      {
        var p = curve.PointAt(t);
        surface.ClosestPoint(p, out double u, out double v);
        return (p - surface.PointAt(u, v)) * surface.NormalAt(u, v);
      };
      var events = new System.Collections.Generic.List<IntersectionEvent>();
      System.Action<double> add = t =>
      {
        var p = curve.PointAt(t);
        surface.ClosestPoint(p, out double u, out double v);
        var q = surface.PointAt(u, v);
        if (p.DistanceTo(q) > tol) return;
        if (surface is BrepFace face && face.IsPointOnFace(u, v) == PointFaceRelation.Exterior) return;
        if (events.Count > 0 && events[events.Count - 1].PointA.DistanceTo(p) <= tol) return;
        events.Add(new IntersectionEvent { PointA = p, PointA2 = p, PointB = q, PointB2 = q, ParameterA = t, ParameterB = u, OverlapA = new Interval(t, t), OverlapB = new Interval(u, v) });
      };
      double prevT = d.T0, prevD = signed(prevT);
      if (Math.Abs(prevD) <= tol) add(prevT);
      for (int i = 1; i <= n; i++)
      {
        double t = d.ParameterAt((double)i / n), dist = signed(t);
        if (Math.Abs(dist) <= tol && Math.Abs(prevD) > tol) add(t);
        else if (prevD * dist < 0 && Math.Abs(dist) > tol)
        {
          double a = prevT, b = t, da = prevD;
          for (int k = 0; k < 60; k++) { double m = 0.5 * (a + b), dm = signed(m); if (da * dm <= 0) b = m; else { a = m; da = dm; } }
          add(0.5 * (a + b));
        }
        prevT = t; prevD = dist;
      }
      return new CurveIntersections(events);
    }
    static void Add(System.Collections.Generic.List<IntersectionEvent> events, Curve curve, double t, Plane plane)
    {
      var p = curve.PointAt(t);
      plane.ClosestParameter(p, out double u, out double v);
      events.Add(new IntersectionEvent { PointA = p, PointA2 = p, PointB = plane.PointAt(u, v), PointB2 = plane.PointAt(u, v), ParameterA = t, ParameterB = u, OverlapA = new Interval(t, t), OverlapB = new Interval(u, v) });
    }
    static void AddOverlap(System.Collections.Generic.List<IntersectionEvent> events, Curve curve, double t0, double t1, Plane plane)
    {
      Point3d p = curve.PointAt(t0), q = curve.PointAt(t1);
      plane.ClosestParameter(p, out double u0, out double v0);
      plane.ClosestParameter(q, out double u1, out double v1);
      events.Add(new IntersectionEvent { IsOverlap = true, PointA = p, PointA2 = q, PointB = plane.PointAt(u0, v0), PointB2 = plane.PointAt(u1, v1), ParameterA = t0, ParameterB = u0, OverlapA = new Interval(t0, t1), OverlapB = new Interval(u0, u1) });
    }
    /// <summary>Points where the curve crosses itself, found between the non-adjacent segments of its sampled polyline.</summary>
    public static CurveIntersections CurveSelf(Curve curve, double tolerance)
    {
      if (curve == null) return null;
      // Only crossings between non-neighbouring chords of 256 sampled chords are found, and their
      // parameters come from the chords rather than the curve, so a small loop inside two
      // neighbouring chords is missed, while Rhino finds it on the curve itself.
      const int n = 256;
      var d = curve.Domain;
      var p = Enumerable.Range(0, n + 1).Select(i => curve.PointAt(d.ParameterAt((double)i / n))).ToArray();
      var events = new System.Collections.Generic.List<IntersectionEvent>();
      double tol = Math.Max(tolerance, RhinoMath.ZeroTolerance);
      for (int i = 0; i < n; i++)
        for (int j = i + 2; j < n; j++)
        {
          if (curve.IsClosed && i == 0 && j == n - 1) continue;
          var la = new Line(p[i], p[i + 1]); var lb = new Line(p[j], p[j + 1]);
          if (!LineLine(la, lb, out double s, out double t, 0, true)) continue;
          if (la.PointAt(s).DistanceTo(lb.PointAt(t)) > tol) continue;
          double ta = d.ParameterAt((i + s) / n), tb = d.ParameterAt((j + t) / n);
          events.Add(new IntersectionEvent { PointA = curve.PointAt(ta), PointA2 = curve.PointAt(ta), PointB = curve.PointAt(tb), PointB2 = curve.PointAt(tb), ParameterA = ta, ParameterB = tb, OverlapA = new Interval(ta, ta), OverlapB = new Interval(tb, tb) });
        }
      return new CurveIntersections(events);
    }
    /// <summary>Crossings of two curves found between their sampled polylines; overlaps are not detected.</summary>
    public static CurveIntersections CurveCurve(Curve curveA, Curve curveB, double tolerance, double overlapTolerance)
    {
      if (curveA == null || curveB == null) return null;
      // The overlapTolerance argument is never read here, while Rhino uses it when deciding
      // overlaps. Chords that run parallel are skipped by LineLine, so a shared stretch of two
      // curves gives no event for its inside.
      const int n = 256;
      var da = curveA.Domain; var db = curveB.Domain;
      var pa = Enumerable.Range(0, n + 1).Select(i => curveA.PointAt(da.ParameterAt((double)i / n))).ToArray();
      var pb = Enumerable.Range(0, n + 1).Select(i => curveB.PointAt(db.ParameterAt((double)i / n))).ToArray();
      var events = new System.Collections.Generic.List<IntersectionEvent>();
      for (int i = 0; i < n; i++)
        for (int j = 0; j < n; j++)
        {
          var la = new Line(pa[i], pa[i + 1]); var lb = new Line(pb[j], pb[j + 1]);
          if (!LineLine(la, lb, out double s, out double t, 0, true)) continue;
          var qa = la.PointAt(s); var qb = lb.PointAt(t);
          if (qa.DistanceTo(qb) > Math.Max(tolerance, RhinoMath.ZeroTolerance)) continue;
          double ta = da.ParameterAt((i + s) / n), tb = db.ParameterAt((j + t) / n);
          for (int k = 0; k < 8; k++)
          {
            if (curveB.ClosestPoint(curveA.PointAt(ta), out double nb)) tb = nb;
            if (curveA.ClosestPoint(curveB.PointAt(tb), out double na)) ta = na;
          }
          qa = curveA.PointAt(ta);
          if (events.Any(e => e.PointA.DistanceTo(qa) <= Math.Max(tolerance, RhinoMath.ZeroTolerance))) continue;
          events.Add(new IntersectionEvent { PointA = curveA.PointAt(ta), PointA2 = curveA.PointAt(ta), PointB = curveB.PointAt(tb), PointB2 = curveB.PointAt(tb), ParameterA = ta, ParameterB = tb, OverlapA = new Interval(ta, ta), OverlapB = new Interval(tb, tb) });
        }
      return new CurveIntersections(events.OrderBy(e => e.ParameterA));
    }
    /// <summary>Angles on the circle where it meets the plane.</summary>
    public static PlaneCircleIntersection PlaneCircle(Plane plane, Circle circle, out double firstCircleParameter, out double secondCircleParameter)
    {
      firstCircleParameter = secondCircleParameter = RhinoMath.UnsetValue;
      var cp = circle.Plane;
      double a = plane.ZAxis * cp.XAxis * circle.Radius, b = plane.ZAxis * cp.YAxis * circle.Radius, c = plane.DistanceTo(cp.Origin);
      double r = Math.Sqrt(a * a + b * b);
      if (r <= RhinoMath.ZeroTolerance) return Math.Abs(c) <= RhinoMath.ZeroTolerance ? PlaneCircleIntersection.Coincident : PlaneCircleIntersection.Parallel;
      double k = -c / r;
      if (Math.Abs(k) > 1 + RhinoMath.SqrtEpsilon) return PlaneCircleIntersection.None;
      double phi = Math.Atan2(b, a), acos = Math.Acos(Math.Max(-1, Math.Min(1, k)));
      double t1 = phi - acos, t2 = phi + acos;
      Func<double, double> wrap = t => { t %= 2 * Math.PI; return t < 0 ? t + 2 * Math.PI : t; };
      firstCircleParameter = wrap(t1); secondCircleParameter = wrap(t2);
      return Math.Abs(Math.Abs(k) - 1) <= RhinoMath.SqrtEpsilon ? PlaneCircleIntersection.Tangent : PlaneCircleIntersection.Secant;
    }
    /// <summary>Where the plane cuts the brep's polygon faces: one line per crossed face, and no points.</summary>
    /// <summary>Where a curve, surface, brep, extrusion or point meets the plane: overlap pieces and section curves, and crossing points.</summary>
    public static bool GeometryPlane(GeometryBase geometry, Plane plane, double tolerance, bool joinCurves, RhinoDoc doc, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
    {
      intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
      if (geometry == null || !plane.IsValid) return false;
      switch (geometry)
      {
        case Curve curve:
          var events = CurvePlane(curve, plane, tolerance);
          if (events == null) return true;
          var curves = new System.Collections.Generic.List<Curve>(); var points = new System.Collections.Generic.List<Point3d>();
          for (int i = 0; i < events.Count; i++)
          {
            var e = events[i];
            if (e.IsOverlap) { var piece = curve.Trim(e.OverlapA.T0, e.OverlapA.T1); if (piece != null) curves.Add(piece); }
            else points.Add(e.PointA);
          }
          intersectionCurves = joinCurves && curves.Count > 1 ? Curve.JoinCurves(curves, tolerance) : curves.ToArray();
          intersectionPoints = points.ToArray();
          return true;
        case Point point:
          if (System.Math.Abs(plane.DistanceTo(point.Location)) <= tolerance) intersectionPoints = new[] { point.Location };
          return true;
        case Brep brep:
          return BrepPlane(brep, plane, tolerance, joinCurves, out intersectionCurves, out intersectionPoints);
        case Surface surface:
          return BrepPlane(Brep.CreateFromSurface(surface), plane, tolerance, joinCurves, out intersectionCurves, out intersectionPoints);
      }
      return false;
    }
    /// <summary>
    /// Each face is taken as its list of corner points, so a curved face is cut as the polygon
    /// through those points and yields straight segments, and intersectionPoints always stays
    /// empty. Rhino instead cuts the face's surface itself, returning curved sections and any
    /// isolated touching points.
    /// </summary>
    public static bool BrepPlane(Brep brep, Plane plane, double tolerance, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
    {
      intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
      if (brep == null || !plane.IsValid) return false;
      var curves = new System.Collections.Generic.List<Curve>();
      foreach (var f in brep.m_faces)
      {
        var hits = new System.Collections.Generic.List<Point3d>();
        for (int i = 0; i < f.Count; i++)
        {
          var a = f[i]; var b = f[(i + 1) % f.Count];
          double da = plane.DistanceTo(a), db = plane.DistanceTo(b);
          if (Math.Abs(da) <= tolerance) { if (!hits.Any(h => h.DistanceTo(a) <= tolerance)) hits.Add(a); continue; }
          if (da * db < 0 && Math.Abs(db) > tolerance) { var p = a + (b - a) * (da / (da - db)); if (!hits.Any(h => h.DistanceTo(p) <= tolerance)) hits.Add(p); }
        }
        if (hits.Count < 2) continue;
        var origin = hits[0]; var dir = hits[1] - hits[0];
        hits.Sort((p, q) => ((p - origin) * dir).CompareTo((q - origin) * dir));
        for (int i = 0; i + 1 < hits.Count; i += 2) curves.Add(new LineCurve(hits[i], hits[i + 1]));
      }
      intersectionCurves = curves.ToArray();
      return true;
    }
    /// <summary>As above; with joinCurves the cut segments are joined end to end into polylines.</summary>
    public static bool BrepPlane(Brep brep, Plane plane, double tolerance, bool joinCurves, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
    {
      if (!BrepPlane(brep, plane, tolerance, out intersectionCurves, out intersectionPoints)) return false;
      if (!joinCurves) return true;
      var segments = intersectionCurves.Select(c => new Line(c.PointAtStart, c.PointAtEnd)).ToList();
      var joined = new System.Collections.Generic.List<Curve>();
      while (segments.Count > 0)
      {
        var chain = new Polyline { segments[0].From, segments[0].To };
        segments.RemoveAt(0);
        bool grew = true;
        while (grew)
        {
          grew = false;
          for (int i = 0; i < segments.Count; i++)
          {
            var l = segments[i];
            var end = chain[chain.Count - 1]; var start = chain[0];
            if (l.From.DistanceTo(end) <= tolerance) chain.Add(l.To);
            else if (l.To.DistanceTo(end) <= tolerance) chain.Add(l.From);
            else if (l.To.DistanceTo(start) <= tolerance) chain.Insert(0, l.From);
            else if (l.From.DistanceTo(start) <= tolerance) chain.Insert(0, l.To);
            else continue;
            segments.RemoveAt(i); grew = true; break;
          }
        }
        joined.Add(new PolylineCurve(chain));
      }
      intersectionCurves = joined.ToArray();
      return true;
    }
    /// <summary>Closest parameters of two lines; with a tolerance above zero they must come that close.</summary>
    public static bool LineLine(Line lineA, Line lineB, out double a, out double b, double tolerance, bool finiteSegments)
    {
      a = b = 0;
      var d1 = lineA.To - lineA.From; var d2 = lineB.To - lineB.From; var r = lineA.From - lineB.From;
      double aa = d1 * d1, ee = d2 * d2, f = d2 * r;
      if (aa <= double.Epsilon || ee <= double.Epsilon) return false;
      double c = d1 * r, bb = d1 * d2, denom = aa * ee - bb * bb;
      if (Math.Abs(denom) <= RhinoMath.ZeroTolerance * aa * ee) return false;
      a = (bb * f - c * ee) / denom;
      b = (aa * f - bb * c) / denom;
      if (finiteSegments)
      {
        a = Math.Max(0, Math.Min(1, a));
        b = Math.Max(0, Math.Min(1, (bb * a + f) / ee));
        a = Math.Max(0, Math.Min(1, (bb * b - c) / aa));
      }
      if (tolerance > 0 && lineA.PointAt(a).DistanceTo(lineB.PointAt(b)) > tolerance) return false;
      return true;
    }
    public static bool LineLine(Line lineA, Line lineB, out double a, out double b) { return LineLine(lineA, lineB, out a, out b, 0.0, false); }

    /// <summary>The parameter interval of the line inside the box (slab method).</summary>
    public static bool LineBox(Line line, BoundingBox box, double tolerance, out Interval lineParameters)
    {
      lineParameters = Interval.Unset;
      if (!box.IsValid) return false;
      box.Inflate(Math.Max(0, tolerance));
      double t0 = double.NegativeInfinity, t1 = double.PositiveInfinity;
      double[] o = { line.From.X, line.From.Y, line.From.Z };
      var dv = line.To - line.From;
      double[] d = { dv.X, dv.Y, dv.Z };
      double[] mn = { box.Min.X, box.Min.Y, box.Min.Z }, mx = { box.Max.X, box.Max.Y, box.Max.Z };
      for (int i = 0; i < 3; i++)
      {
        if (Math.Abs(d[i]) < 1e-300) { if (o[i] < mn[i] || o[i] > mx[i]) return false; continue; }
        double s0 = (mn[i] - o[i]) / d[i], s1 = (mx[i] - o[i]) / d[i];
        if (s0 > s1) { var t = s0; s0 = s1; s1 = t; }
        t0 = Math.Max(t0, s0); t1 = Math.Min(t1, s1);
        if (t0 > t1) return false;
      }
      lineParameters = new Interval(t0, t1);
      return true;
    }
    public static bool LineBox(Line line, Box box, double tolerance, out Interval lineParameters)
    {
      var toBox = Transform.ChangeBasis(Plane.WorldXY, box.Plane);
      var local = line; local.Transform(toBox);
      return LineBox(local, new BoundingBox(box.X.Min, box.Y.Min, box.Z.Min, box.X.Max, box.Y.Max, box.Z.Max), tolerance, out lineParameters);
    }
  }
}
