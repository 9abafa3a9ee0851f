// Stand-in for the host's curve base: evaluation through its subclass, lengths and closest points by sampling.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public abstract class Curve : GeometryBase
  {
    const int Samples = 256;
    protected Curve() { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Curve;
    public virtual Interval Domain { get; set; } = new Interval(0, 1);
    public int Dimension => 3;
    public virtual int Degree => 1;
    public virtual int SpanCount => 1;

    /// <summary>The point at parameter t.</summary>
    internal abstract Point3d Evaluate(double t);

    public Point3d PointAt(double t) { return Evaluate(t); }
    /// <summary>The point at the middle of the curve's domain.</summary>
    public Point3d PointAtMid => PointAt(Domain.Mid);
    public Point3d PointAtStart => Evaluate(Domain.T0);
    public Point3d PointAtEnd => Evaluate(Domain.T1);
    public Point3d PointAtNormalizedLength(double length)
    {
      return NormalizedLengthParameter(length, out double t) ? Evaluate(t) : Point3d.Unset;
    }
    public Point3d PointAtLength(double length)
    {
      return LengthParameter(length, out double t) ? Evaluate(t) : Point3d.Unset;
    }

    public virtual Vector3d TangentAt(double t)
    {
      var d = Domain;
      double h = Math.Max(Math.Abs(d.Length) * 1e-6, 1e-12);
      double a = Math.Max(d.Min, t - h), b = Math.Min(d.Max, t + h);
      var v = Evaluate(b) - Evaluate(a);
      v.Unitize();
      return v;
    }
    public Vector3d TangentAtStart => TangentAt(Domain.T0);
    public Vector3d TangentAtEnd => TangentAt(Domain.T1);

    public virtual bool IsClosed => PointAtStart.DistanceTo(PointAtEnd) <= RhinoMath.ZeroTolerance;
    /// <summary>The curve lengthened at the ends along its end segments; polyline-shaped curves only (null for others, and for closed curves).</summary>
    public Curve Extend(CurveEnd side, double length, CurveExtensionStyle style)
    {
      if (IsClosed || length <= 0 || !TryGetPolyline(out Polyline pl) || pl.Count < 2) return null;
      var points = new List<Point3d>(pl);
      if (side == CurveEnd.Start || side == CurveEnd.Both) { var d = points[0] - points[1]; d.Unitize(); points[0] = points[0] + d * length; }
      if (side == CurveEnd.End || side == CurveEnd.Both) { int n = points.Count - 1; var d = points[n] - points[n - 1]; d.Unitize(); points[n] = points[n] + d * length; }
      return points.Count == 2 ? (Curve)new LineCurve(points[0], points[1]) : new PolylineCurve(points);
    }
    public bool IsPeriodic => false;
    public bool IsValid2 => IsValid;

    internal List<Point3d> Sample(int count)
    {
      var d = Domain;
      var pts = new List<Point3d>(count + 1);
      for (int i = 0; i <= count; i++) pts.Add(Evaluate(d.ParameterAt((double)i / count)));
      return pts;
    }
    internal override IEnumerable<Point3d> DefiningPoints() { return Sample(Samples); }

    public virtual double GetLength()
    {
      var pts = Sample(Samples * 4);
      double len = 0;
      for (int i = 1; i < pts.Count; i++) len += pts[i - 1].DistanceTo(pts[i]);
      return len;
    }
    public double GetLength(double fractionalTolerance) { return GetLength(); }
    /// <summary>The length of the part of the curve over a subdomain, summed over 256 straight steps.</summary>
    public double GetLength(double fractionalTolerance, Interval subdomain)
    {
      const int steps = 256;
      double length = 0;
      Point3d prev = PointAt(subdomain.T0);
      for (int i = 1; i <= steps; i++)
      {
        Point3d p = PointAt(subdomain.ParameterAt((double)i / steps));
        length += prev.DistanceTo(p);
        prev = p;
      }
      return length;
    }
    /// <summary>True when the curve is shorter than the tolerance.</summary>
    public bool IsShort(double tolerance) { return GetLength() < tolerance; }
    public double GetLength(Interval subdomain)
    {
      double len = 0; Point3d prev = Evaluate(subdomain.T0);
      for (int i = 1; i <= Samples * 4; i++) { var p = Evaluate(subdomain.ParameterAt((double)i / (Samples * 4))); len += prev.DistanceTo(p); prev = p; }
      return len;
    }

    public bool LengthParameter(double segmentLength, out double t)
    {
      t = Domain.T0;
      double total = GetLength();
      if (segmentLength < 0 || segmentLength > total + RhinoMath.SqrtEpsilon) return false;
      return NormalizedLengthParameter(total <= 0 ? 0 : segmentLength / total, out t);
    }
    public bool NormalizedLengthParameter(double s, out double t)
    {
      var d = Domain;
      int n = Samples * 4;
      var pts = Sample(n);
      var acc = new double[pts.Count];
      for (int i = 1; i < pts.Count; i++) acc[i] = acc[i - 1] + pts[i - 1].DistanceTo(pts[i]);
      double total = acc[acc.Length - 1];
      double target = s * total;
      t = d.T0;
      if (s < 0 || s > 1) return false;
      for (int i = 1; i < acc.Length; i++)
      {
        if (acc[i] >= target)
        {
          double seg = acc[i] - acc[i - 1];
          double f = seg <= 0 ? 0 : (target - acc[i - 1]) / seg;
          t = d.ParameterAt((i - 1 + f) / n);
          return true;
        }
      }
      t = d.T1;
      return true;
    }

    public virtual bool ClosestPoint(Point3d testPoint, out double t)
    {
      var d = Domain;
      int n = Samples * 4;
      double best = double.MaxValue; t = d.T0;
      for (int i = 0; i <= n; i++)
      {
        double ti = d.ParameterAt((double)i / n);
        double di = Evaluate(ti).DistanceToSquared(testPoint);
        if (di < best) { best = di; t = ti; }
      }
      double step = d.Length / n;
      for (int k = 0; k < 40; k++)
      {
        step *= 0.5;
        double a = Math.Max(d.Min, t - step), b = Math.Min(d.Max, t + step);
        double da = Evaluate(a).DistanceToSquared(testPoint), db = Evaluate(b).DistanceToSquared(testPoint);
        if (da < best) { best = da; t = a; }
        if (db < best) { best = db; t = b; }
      }
      return true;
    }
    /// <summary>The largest and smallest distances from one curve to the other, over samples of both taken both ways.</summary>
    public static bool GetDistancesBetweenCurves(Curve curveA, Curve curveB, double tolerance, out double maxDistance, out double maxDistanceParameterA, out double maxDistanceParameterB, out double minDistance, out double minDistanceParameterA, out double minDistanceParameterB)
    {
      maxDistance = maxDistanceParameterA = maxDistanceParameterB = minDistance = minDistanceParameterA = minDistanceParameterB = RhinoMath.UnsetValue;
      if (curveA == null || curveB == null) return false;
      double max = -1, min = double.MaxValue;
      const int n = 64;
      for (int side = 0; side < 2; side++)
      {
        var from = side == 0 ? curveA : curveB; var to = side == 0 ? curveB : curveA;
        for (int i = 0; i <= n; i++)
        {
          double s = from.Domain.ParameterAt((double)i / n);
          if (!to.ClosestPoint(from.PointAt(s), out double t)) continue;
          double dist = from.PointAt(s).DistanceTo(to.PointAt(t));
          double ta = side == 0 ? s : t, tb = side == 0 ? t : s;
          if (dist > max) { max = dist; maxDistanceParameterA = ta; maxDistanceParameterB = tb; }
          if (dist < min) { min = dist; minDistanceParameterA = ta; minDistanceParameterB = tb; }
        }
      }
      if (max < 0) return false;
      maxDistance = max; minDistance = min;
      return true;
    }
    public bool ClosestPoint(Point3d testPoint, out double t, double maximumDistance)
    {
      ClosestPoint(testPoint, out t);
      return maximumDistance <= 0 || Evaluate(t).DistanceTo(testPoint) <= maximumDistance;
    }
    /// <summary>The nearest pair of points of this curve and another: the nearest sampled pair, refined by projecting from one curve to the other in turn.</summary>
    public bool ClosestPoints(Curve otherCurve, out Point3d pointOnThisCurve, out Point3d pointOnOtherCurve)
    {
      pointOnThisCurve = pointOnOtherCurve = Point3d.Unset;
      if (otherCurve == null) return false;
      double best = double.MaxValue;
      var others = otherCurve.Sample(Samples);
      foreach (var p in Sample(Samples))
        foreach (var q in others)
        {
          double d = p.DistanceToSquared(q);
          if (d < best) { best = d; pointOnThisCurve = p; pointOnOtherCurve = q; }
        }
      for (int i = 0; i < 50; i++)
      {
        ClosestPoint(pointOnOtherCurve, out double ta);
        var pa = Evaluate(ta);
        otherCurve.ClosestPoint(pa, out double tb);
        var pb = otherCurve.Evaluate(tb);
        bool settled = pa.DistanceTo(pointOnThisCurve) + pb.DistanceTo(pointOnOtherCurve) <= RhinoMath.ZeroTolerance;
        pointOnThisCurve = pa; pointOnOtherCurve = pb;
        if (settled) break;
      }
      return true;
    }
    /// <summary>The frame at t: origin on the curve, X along the tangent, Y toward the centre of curvature (a perpendicular where the curve is straight).</summary>
    public bool FrameAt(double t, out Plane plane)
    {
      plane = Plane.Unset;
      var x = TangentAt(t);
      if (x.IsZero) return false;
      var k = CurvatureAt(t);
      var y = k - (k * x) * x;
      if (!y.Unitize()) { y = new Vector3d(); y.PerpendicularTo(x); y.Unitize(); }
      plane = new Plane(PointAt(t), x, y);
      return true;
    }

    /// <summary>The frame at t whose normal (Z) is the tangent: X toward the centre of curvature (a perpendicular where the curve is straight).</summary>
    public bool PerpendicularFrameAt(double t, out Plane plane)
    {
      plane = Plane.Unset;
      if (!FrameAt(t, out var f)) return false;
      plane = new Plane(f.Origin, f.YAxis, Vector3d.CrossProduct(f.XAxis, f.YAxis));
      return true;
    }

    public double[] DivideByCount(int segmentCount, bool includeEnds)
    {
      if (segmentCount < 1) return null;
      var list = new List<double>();
      for (int i = includeEnds ? 0 : 1; i <= (includeEnds ? segmentCount : segmentCount - 1); i++)
      {
        NormalizedLengthParameter((double)i / segmentCount, out double t);
        list.Add(t);
      }
      return list.ToArray();
    }
    public double[] DivideByLength(double segmentLength, bool includeEnds)
    {
      double total = GetLength();
      if (segmentLength <= 0 || segmentLength > total) return null;
      int count = (int)Math.Floor(total / segmentLength + RhinoMath.SqrtEpsilon);
      var list = new List<double>();
      for (int i = includeEnds ? 0 : 1; i <= count; i++)
      {
        NormalizedLengthParameter(Math.Min(1.0, i * segmentLength / total), out double t);
        list.Add(t);
      }
      return list.ToArray();
    }

    public bool IsPlanar() { return IsPlanar(RhinoMath.ZeroTolerance); }
    public bool IsPlanar(double tolerance) { return TryGetPlane(out _, tolerance); }
    public bool TryGetPlane(out Plane plane) { return TryGetPlane(out plane, RhinoMath.ZeroTolerance); }
    public virtual bool TryGetPlane(out Plane plane, double tolerance)
    {
      var pts = Sample(64);
      plane = Plane.Unset;
      if (IsLinear(tolerance))
      {
        var dir = PointAtEnd - PointAtStart;
        var perp = new Vector3d(); perp.PerpendicularTo(dir);
        plane = new Plane(PointAtStart, dir, perp);
        return true;
      }
      var rc = Plane.FitPlaneToPoints(pts, out plane);
      if (rc == PlaneFitResult.Failure) return false;
      foreach (var p in pts) if (Math.Abs(plane.DistanceTo(p)) > Math.Max(tolerance, RhinoMath.SqrtEpsilon)) return false;
      return true;
    }
    public bool IsInPlane(Plane testPlane) { return IsInPlane(testPlane, RhinoMath.ZeroTolerance); }
    public bool IsInPlane(Plane testPlane, double tolerance)
    {
      return Sample(64).All(p => Math.Abs(testPlane.DistanceTo(p)) <= Math.Max(tolerance, RhinoMath.SqrtEpsilon));
    }

    public bool IsLinear() { return IsLinear(RhinoMath.ZeroTolerance); }
    public virtual bool IsLinear(double tolerance)
    {
      var line = new Line(PointAtStart, PointAtEnd);
      if (line.Length <= tolerance) return false;
      return Sample(64).All(p => line.DistanceTo(p, false) <= Math.Max(tolerance, RhinoMath.SqrtEpsilon));
    }
    public virtual bool IsPolyline() { return false; }
    public virtual bool TryGetPolyline(out Polyline polyline) { polyline = null; return false; }
    public virtual bool IsArc() { return false; }
    public virtual bool TryGetArc(out Arc arc) { arc = new Arc(); return false; }
    /// <summary>The ellipse a NURBS curve was made from (its copies keep it, a transform drops it), or a circle as an ellipse of equal radii.</summary>
    internal Ellipse? SourceEllipse;
    public bool TryGetEllipse(out Ellipse ellipse)
    {
      if (SourceEllipse is Ellipse e) { ellipse = e; return true; }
      if (TryGetCircle(out Circle c)) { ellipse = new Ellipse(c.Plane, c.Radius, c.Radius); return true; }
      ellipse = new Ellipse();
      return false;
    }
    public bool TryGetArc(out Arc arc, double tolerance) { return TryGetArc(out arc); }
    public bool IsCircle() { return TryGetArc(out Arc a) && a.IsCircle; }
    public bool TryGetCircle(out Circle circle)
    {
      circle = Circle.Unset;
      if (!TryGetArc(out Arc a) || !a.IsCircle) return false;
      circle = new Circle(a.Plane, a.Radius);
      return true;
    }

    public CurveOrientation ClosedCurveOrientation() { return ClosedCurveOrientation(Plane.WorldXY); }
    public CurveOrientation ClosedCurveOrientation(Vector3d upDirection) { return ClosedCurveOrientation(new Plane(Point3d.Origin, upDirection)); }
    public CurveOrientation ClosedCurveOrientation(Plane plane)
    {
      if (!IsClosed) return CurveOrientation.Undefined;
      var pts = Sample(Samples);
      double area = 0;
      for (int i = 1; i < pts.Count; i++)
      {
        plane.ClosestParameter(pts[i - 1], out double x0, out double y0);
        plane.ClosestParameter(pts[i], out double x1, out double y1);
        area += x0 * y1 - x1 * y0;
      }
      return area > 0 ? CurveOrientation.CounterClockwise : area < 0 ? CurveOrientation.Clockwise : CurveOrientation.Undefined;
    }

    public virtual bool Reverse() { return false; }
    public Curve DuplicateCurve() { return (Curve)Duplicate(); }
    /// <summary>A curve's place in a chain: its index in the sorted array and whether it runs backwards there.</summary>
    public sealed class SortedSegment
    {
      internal SortedSegment(int curveId, bool reversed) { CurveId = curveId; Reversed = reversed; }
      public int CurveId { get; }
      public bool Reversed { get; }
    }
    /// <summary>
    /// Sorts the curves into chains whose ends meet within the tolerance, each curve taken once and
    /// turned as needed; false when there is nothing to sort.
    /// </summary>
    public static bool SortCurves(IEnumerable<Curve> curves, double tolerance, out IList<IList<SortedSegment>> chains)
    {
      return SortCurves(curves?.ToArray(), tolerance, out chains);
    }
    public static bool SortCurves(Curve[] curves, double tolerance, out IList<IList<SortedSegment>> chains)
    {
      chains = new List<IList<SortedSegment>>();
      if (curves == null || curves.Length == 0) return false;
      var used = new bool[curves.Length];
      Point3d End(int i, bool reversed) => reversed ? curves[i].PointAtStart : curves[i].PointAtEnd;
      Point3d Start(int i, bool reversed) => reversed ? curves[i].PointAtEnd : curves[i].PointAtStart;
      for (int first = 0; first < curves.Length; first++)
      {
        if (used[first] || curves[first] == null) continue;
        used[first] = true;
        var chain = new List<SortedSegment> { new SortedSegment(first, false) };
        // grow at the end, then at the start
        for (bool grown = true; grown;)
        {
          grown = false;
          var last = chain[chain.Count - 1];
          var head = chain[0];
          for (int i = 0; i < curves.Length && !grown; i++)
          {
            if (used[i] || curves[i] == null) continue;
            foreach (bool rev in new[] { false, true })
            {
              if (Start(i, rev).DistanceTo(End(last.CurveId, last.Reversed)) <= tolerance) { chain.Add(new SortedSegment(i, rev)); used[i] = grown = true; break; }
              if (End(i, rev).DistanceTo(Start(head.CurveId, head.Reversed)) <= tolerance) { chain.Insert(0, new SortedSegment(i, rev)); used[i] = grown = true; break; }
            }
          }
        }
        chains.Add(chain);
      }
      return chains.Count > 0;
    }
    public Curve ProjectToPlane(Plane plane) { return ProjectToPlane(this, plane); }
    /// <summary>This curve refitted with the template's degree, knots and control point count (uniform cubic when subdFriendly),
    /// through this curve's ends; maxDeviation runs from the farthest sample of this curve to the result. Null when the fit fails.</summary>
    public Curve RebuildToMatchTemplateCurve(Curve template, bool flipSource, bool preserveEndTangents, bool subdFriendly, ref Line maxDeviation)
    {
      return CurveTemplateFit.Rebuild(this, template, flipSource, preserveEndTangents, subdFriendly, ref maxDeviation);
    }
    /// <summary>The closed curve as a polygon in plane coordinates: its polyline, or points sampled within the tolerance.</summary>
    Clipper2Lib.PathD PlanePolygon(Plane plane, double tolerance)
    {
      if (!TryGetPolyline(out Polyline pl))
      {
        int n = 64;
        var d = Domain;
        // Doubles the sampling until the chord midpoints lie within the tolerance of the curve.
        for (; n < 8192; n *= 2)
        {
          bool fine = true;
          for (int i = 0; i < n && fine; i++)
          {
            Point3d a = PointAt(d.ParameterAt((double)i / n)), b = PointAt(d.ParameterAt((i + 1.0) / n)), m = PointAt(d.ParameterAt((i + 0.5) / n));
            fine = (0.5 * (a + b)).DistanceTo(m) <= tolerance;
          }
          if (fine) break;
        }
        pl = new Polyline(Enumerable.Range(0, n).Select(i => PointAt(d.ParameterAt((double)i / n))));
      }
      var path = new Clipper2Lib.PathD();
      int count = pl.Count > 1 && pl[0].DistanceTo(pl[pl.Count - 1]) <= tolerance ? pl.Count - 1 : pl.Count;
      for (int i = 0; i < count; i++) { plane.ClosestParameter(pl[i], out double x, out double y); path.Add(new Clipper2Lib.PointD(x, y)); }
      return path;
    }
    /// <summary>Where the point lies against the closed planar curve, measured in the plane.</summary>
    public PointContainment Contains(Point3d testPoint, Plane plane, double tolerance)
    {
      if (!IsClosed || !testPoint.IsValid || !plane.IsValid) return PointContainment.Unset;
      if (ClosestPoint(testPoint, out double t) && PointAt(t).DistanceTo(testPoint) <= tolerance) return PointContainment.Coincident;
      plane.ClosestParameter(testPoint, out double x, out double y);
      var r = Clipper2Lib.Clipper.PointInPolygon(new Clipper2Lib.PointD(x, y), PlanePolygon(plane, tolerance));
      return r == Clipper2Lib.PointInPolygonResult.IsOutside ? PointContainment.Outside : PointContainment.Inside;
    }
    /// <summary>
    /// The outlines of the union of the regions bounded by the closed coplanar curves (as polylines within the tolerance).
    /// indexMap gives, for each input curve, the output outline whose region holds it. Empty when the curves are not closed and coplanar.
    /// </summary>
    public static Curve[] CreateBooleanUnion(IEnumerable<Curve> curves, double tolerance, out int[] indexMap)
    {
      indexMap = new int[0];
      var list = curves?.ToList() ?? new List<Curve>();
      if (list.Count == 0 || list.Any(c => c == null || !c.IsClosed) || !list[0].TryGetPlane(out Plane plane, tolerance)) return new Curve[0];
      if (list.Any(c => !c.TryGetPlane(out Plane p, tolerance) || Math.Abs(plane.DistanceTo(p.Origin)) > tolerance || Math.Abs(Math.Abs(p.ZAxis * plane.ZAxis) - 1) > RhinoMath.SqrtEpsilon)) return new Curve[0];
      var inputs = new Clipper2Lib.PathsD();
      foreach (var c in list)
      {
        var path = c.PlanePolygon(plane, tolerance);
        if (Clipper2Lib.Clipper.Area(path) < 0) path.Reverse();
        inputs.Add(path);
      }
      int digits = Math.Max(0, Math.Min(8, (int)Math.Ceiling(-Math.Log10(Math.Max(tolerance, 1e-8))) + 1));
      var result = Clipper2Lib.Clipper.Union(inputs, new Clipper2Lib.PathsD(), Clipper2Lib.FillRule.NonZero, digits);
      var outputs = result.Where(p => p.Count >= 3).ToList();
      var map = new int[list.Count];
      for (int i = 0; i < list.Count; i++)
      {
        // The smallest outer outline holding a corner of the input.
        map[i] = -1; double best = double.MaxValue;
        for (int k = 0; k < outputs.Count; k++)
        {
          double area = Clipper2Lib.Clipper.Area(outputs[k]);
          if (area <= 0 || area >= best) continue;
          if (Clipper2Lib.Clipper.PointInPolygon(inputs[i][0], outputs[k]) == Clipper2Lib.PointInPolygonResult.IsOutside) continue;
          map[i] = k; best = area;
        }
      }
      indexMap = map;
      return outputs.Select(p =>
      {
        var pl = new Polyline(p.Select(q => plane.PointAt(q.x, q.y)));
        pl.Add(pl[0]);
        return (Curve)new PolylineCurve(pl);
      }).ToArray();
    }
    /// <summary>
    /// The outlines of the region of the first closed planar curve that the second does not cover (outer outlines and
    /// the outlines of holes, as polylines within the tolerance); empty when the curves are not closed and coplanar.
    /// </summary>
    public static Curve[] CreateBooleanDifference(Curve curveA, Curve curveB, double tolerance)
    {
      if (curveA == null || curveB == null || !curveA.IsClosed || !curveB.IsClosed || !curveA.TryGetPlane(out Plane plane, tolerance)) return new Curve[0];
      if (!curveB.TryGetPlane(out Plane p, tolerance) || Math.Abs(plane.DistanceTo(p.Origin)) > tolerance || Math.Abs(Math.Abs(p.ZAxis * plane.ZAxis) - 1) > RhinoMath.SqrtEpsilon) return new Curve[0];
      var a = curveA.PlanePolygon(plane, tolerance);
      var b = curveB.PlanePolygon(plane, tolerance);
      if (Clipper2Lib.Clipper.Area(a) < 0) a.Reverse();
      if (Clipper2Lib.Clipper.Area(b) < 0) b.Reverse();
      int digits = Math.Max(0, Math.Min(8, (int)Math.Ceiling(-Math.Log10(Math.Max(tolerance, 1e-8))) + 1));
      var result = Clipper2Lib.Clipper.Difference(new Clipper2Lib.PathsD { a }, new Clipper2Lib.PathsD { b }, Clipper2Lib.FillRule.NonZero, digits);
      return result.Where(q => q.Count >= 3).Select(q =>
      {
        var pl = new Polyline(q.Select(r => plane.PointAt(r.x, r.y)));
        pl.Add(pl[0]);
        return (Curve)new PolylineCurve(pl);
      }).ToArray();
    }
    /// <summary>A copy projected onto the plane along its normal.</summary>
    public static Curve ProjectToPlane(Curve curve, Plane plane)
    {
      if (curve == null || !plane.IsValid) return null;
      var c = (Curve)curve.Duplicate();
      return c.Transform(Geometry.Transform.PlanarProjection(plane)) ? c : null;
    }
    /// <summary>A NURBS curve through the points (chord-length parameters, averaged knots); end tangents are not imposed.</summary>
    public static Curve CreateInterpolatedCurve(IEnumerable<Point3d> points, int degree, CurveKnotStyle knots, Vector3d startTangent, Vector3d endTangent)
    {
      var q = points?.ToList() ?? new List<Point3d>();
      int n = q.Count;
      if (n < 2) return null;
      int p = Math.Max(1, Math.Min(degree, n - 1));
      var u = new double[n];
      double total = 0;
      for (int i = 1; i < n; i++) { double d = q[i].DistanceTo(q[i - 1]); if (knots == CurveKnotStyle.ChordSquareRoot) d = Math.Sqrt(d); if (knots == CurveKnotStyle.Uniform) d = 1; total += d; u[i] = total; }
      if (total <= 0) return null;
      for (int i = 1; i < n; i++) u[i] /= total;
      var U = new double[n + p + 1];
      for (int i = n; i < U.Length; i++) U[i] = 1.0;
      for (int j = 1; j < n - p; j++) { double s = 0; for (int i = j; i < j + p; i++) s += u[i]; U[j + p] = s / p; }
      var A = new Matrix(n, n);
      for (int i = 0; i < n; i++) { var b = Basis(U, p, n, u[i]); for (int j = 0; j < n; j++) A[i, j] = b[j]; }
      if (!A.Invert(1e-14)) return null;
      var nc = new NurbsCurve(3, false, p + 1, n);
      for (int i = 0; i < n; i++)
      {
        double x = 0, y = 0, z = 0;
        for (int j = 0; j < n; j++) { x += A[i, j] * q[j].X; y += A[i, j] * q[j].Y; z += A[i, j] * q[j].Z; }
        nc.Points.SetPoint(i, new Point3d(x, y, z));
      }
      for (int i = 0; i < nc.Knots.Count; i++) nc.Knots[i] = U[i + 1];
      return nc;
    }
    internal static double[] Basis(double[] U, int p, int n, double t)
    {
      var N = new double[n];
      if (t >= U[n]) { N[n - 1] = 1; return N; }
      int span = p;
      while (span < n - 1 && t >= U[span + 1]) span++;
      var left = new double[p + 1]; var right = new double[p + 1]; var b = new double[p + 1];
      b[0] = 1;
      for (int j = 1; j <= p; j++)
      {
        left[j] = t - U[span + 1 - j]; right[j] = U[span + j] - t;
        double saved = 0;
        for (int r = 0; r < j; r++) { double tmp = b[r] / (right[r + 1] + left[j - r]); b[r] = saved + right[r + 1] * tmp; saved = left[j - r] * tmp; }
        b[j] = saved;
      }
      for (int j = 0; j <= p; j++) N[span - p + j] = b[j];
      return N;
    }
    /// <summary>A polyline of the curve within the tolerance and edge lengths (the other limits are not used here).</summary>
    public PolylineCurve ToPolyline(int mainSegmentCount, int subSegmentCount, double maxAngleRadians, double maxChordLengthRatio, double maxAspectRatio, double tolerance, double minEdgeLength, double maxEdgeLength, bool keepStartPoint)
    {
      return ToPolyline(tolerance, maxAngleRadians, minEdgeLength, maxEdgeLength);
    }
    /// <summary>The point (index 0) and its derivatives up to count, by finite differences taken on the given side of t.</summary>
    public Vector3d[] DerivativeAt(double t, int count, CurveEvaluationSide side)
    {
      var d = new Vector3d[count + 1];
      d[0] = new Vector3d(PointAt(t));
      if (count < 1) return d;
      var dom = Domain;
      double h = Math.Max(dom.Length, 1e-9) * 1e-6;
      bool above = side == CurveEvaluationSide.Above || (side == CurveEvaluationSide.Default && t - h < dom.Min);
      if (t + h > dom.Max) above = false;
      if (t - h < dom.Min) above = true;
      double s = above ? h : -h;
      Point3d p0 = PointAt(t), p1 = PointAt(t + s), p2 = PointAt(t + 2 * s);
      d[1] = (p1 - p0) / s;
      for (int i = 2; i <= count; i++) d[i] = i == 2 ? ((p2 - p1) - (p1 - p0)) / (s * s) : Vector3d.Zero;
      return d;
    }
    public Vector3d[] DerivativeAt(double t, int count) { return DerivativeAt(t, count, CurveEvaluationSide.Default); }
    /// <summary>A polyline through points sampled so that no segment is longer than maximumLength (when above zero).</summary>
    public PolylineCurve ToPolyline(double tolerance, double angleTolerance, double minimumLength, double maximumLength)
    {
      if (TryGetPolyline(out Polyline pl)) return new PolylineCurve(pl);
      int count = Samples;
      if (maximumLength > 0) count = Math.Max(count, (int)Math.Ceiling(GetLength() / maximumLength));
      return new PolylineCurve(Sample(count));
    }
    /// <summary>The parameter interval of the span.</summary>
    public Interval SpanDomain(int spanIndex)
    {
      var d = Domain; int n = Math.Max(1, SpanCount);
      if (spanIndex < 0 || spanIndex >= n) return Interval.Unset;
      return new Interval(d.ParameterAt((double)spanIndex / n), d.ParameterAt((double)(spanIndex + 1) / n));
    }
    /// <summary>The pieces: poly curve segments, polyline segments, or a copy of the curve.</summary>
    public Curve[] DuplicateSegments()
    {
      if (this is PolyCurve pc) return Enumerable.Range(0, pc.SegmentCount).Select(i => (Curve)pc.SegmentCurve(i).Duplicate()).ToArray();
      if (TryGetPolyline(out Polyline pl) && pl.Count > 2) return pl.GetSegments().Select(l => (Curve)new LineCurve(l)).ToArray();
      return new[] { (Curve)Duplicate() };
    }
    /// <summary>True when the curve is planar and its sampled points fit an ellipse (centre, axes from their spread).</summary>
    public bool IsEllipse() { return IsEllipse(RhinoMath.ZeroTolerance); }
    public bool IsEllipse(double tolerance)
    {
      if (!IsClosed || !TryGetPlane(out Plane plane, Math.Max(tolerance, RhinoMath.ZeroTolerance))) return false;
      var pts = Sample(Samples); pts.RemoveAt(pts.Count - 1);
      var c = new Point3d(pts.Average(p => p.X), pts.Average(p => p.Y), pts.Average(p => p.Z));
      plane.Origin = c;
      double sxx = 0, syy = 0, sxy = 0;
      var uv = pts.Select(p => { plane.ClosestParameter(p, out double u, out double v); return (u, v); }).ToList();
      foreach (var (u, v) in uv) { sxx += u * u; syy += v * v; sxy += u * v; }
      double ang = 0.5 * Math.Atan2(2 * sxy, sxx - syy);
      double ca = Math.Cos(ang), sa = Math.Sin(ang);
      var rot = uv.Select(q => (q.u * ca + q.v * sa, -q.u * sa + q.v * ca)).ToList();
      double a = rot.Max(q => Math.Abs(q.Item1)), b = rot.Max(q => Math.Abs(q.Item2));
      if (a <= 0 || b <= 0) return false;
      double tol = Math.Max(tolerance, 1e-6) * 10 / Math.Min(a, b);
      return rot.All(q => Math.Abs(q.Item1 * q.Item1 / (a * a) + q.Item2 * q.Item2 / (b * b) - 1) <= Math.Max(tol, 1e-3));
    }
    /// <summary>Simplification is not modelled: null, the answer for a curve that cannot be simplified.</summary>
    public Curve Simplify(CurveSimplifyOptions options, double distanceTolerance, double angleToleranceRadians) { return null; }
    /// <summary>Drops the pieces no longer than the tolerance; true when some were dropped. A curve of one piece has none to drop.</summary>
    public virtual bool RemoveShortSegments(double tolerance) { return false; }
    /// <summary>1 when the curve's NURBS form is exact (NURBS, lines, arcs, polylines), 2 when it is approximated by samples, 0 when invalid.</summary>
    public int HasNurbsForm() { return !IsValid ? 0 : this is NurbsCurve || this is LineCurve || this is ArcCurve || this is PolylineCurve ? 1 : 2; }
    public virtual NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromPoints(Sample(64), 1); }
    public virtual Curve Trim(double t0, double t1) { return null; }
    public Curve Trim(Interval domain) { return Trim(domain.T0, domain.T1); }
    /// <summary>The pieces between the parameters (those inside the domain, in order).</summary>
    public Curve[] Split(IEnumerable<double> t)
    {
      var d = Domain;
      var cuts = t.Where(x => x > d.Min && x < d.Max).Distinct().OrderBy(x => x).ToList();
      cuts.Insert(0, d.Min);
      cuts.Add(d.Max);
      var pieces = new List<Curve>();
      for (int i = 0; i < cuts.Count - 1; i++)
      {
        var piece = Trim(cuts[i], cuts[i + 1]);
        if (piece == null) return null;
        pieces.Add(piece);
      }
      return pieces.ToArray();
    }
    /// <summary>The curvature vector at t (from the change of the tangent over the arc length nearby).</summary>
    public Vector3d CurvatureAt(double t)
    {
      var d = Domain;
      double h = Math.Max(Math.Abs(d.Length) * 1e-4, 1e-10);
      double a = Math.Max(d.Min, t - h), b = Math.Min(d.Max, t + h);
      double s = Evaluate(a).DistanceTo(Evaluate(b));
      if (s <= 0) return Vector3d.Zero;
      return (TangentAt(b) - TangentAt(a)) / s;
    }
    /// <summary>Parameters where the pieces of the curve meet (polyline corners, polycurve joints, inner NURBS knots).</summary>
    internal virtual IEnumerable<double> BreakParameters() { yield break; }
    /// <summary>The first parameter after t0 and up to t1 where the curve is not continuous to the given level.</summary>
    public bool GetNextDiscontinuity(Continuity continuityType, double t0, double t1, out double t)
    {
      t = RhinoMath.UnsetValue;
      double lo = Math.Min(t0, t1), hi = Math.Max(t0, t1);
      foreach (var b in BreakParameters().Where(x => x > lo && x < hi).Distinct().OrderBy(x => x))
      {
        if (!IsDiscontinuousAt(continuityType, b)) continue;
        t = b;
        return true;
      }
      return false;
    }
    bool IsDiscontinuousAt(Continuity c, double b)
    {
      if (c == Continuity.None) return false;
      if (c == Continuity.Cinfinity_continuous || c == Continuity.Gsmooth_continuous) return true;
      var d = Domain;
      double h = Math.Max(Math.Abs(d.Length) * 1e-6, 1e-12);
      var p = Evaluate(b);
      var left = p - Evaluate(Math.Max(d.Min, b - h));
      var right = Evaluate(Math.Min(d.Max, b + h)) - p;
      if (c == Continuity.C0_continuous || c == Continuity.C0_locus_continuous) return false;
      if (!left.Unitize() || !right.Unitize()) return false;
      if (left * right < Math.Cos(RhinoMath.ToRadians(0.1))) return true;
      if (c == Continuity.C1_continuous || c == Continuity.C1_locus_continuous || c == Continuity.G1_continuous || c == Continuity.G1_locus_continuous) return false;
      double k = Math.Max(Math.Abs(d.Length) * 1e-3, 1e-8);
      var ka = CurvatureAt(Math.Max(d.Min, b - k));
      var kb = CurvatureAt(Math.Min(d.Max, b + k));
      return (ka - kb).Length > 1e-3 * Math.Max(1.0, Math.Max(ka.Length, kb.Length));
    }
    public static Curve CreateInterpolatedCurve(IEnumerable<Point3d> points, int degree, CurveKnotStyle knots) { return CreateInterpolatedCurve(points, degree, knots, Vector3d.Unset, Vector3d.Unset); }
    public static Curve CreateInterpolatedCurve(IEnumerable<Point3d> points, int degree) { return CreateInterpolatedCurve(points, degree, CurveKnotStyle.Uniform); }
    /// <summary>A catenary (hanging chain) from start to end that sags along vertical and passes through the point; null when none does.
    /// The curve interpolates stencilDivisionCount + 1 points of the exact catenary (at equal arc lengths, or equal horizontal steps).</summary>
    public static NurbsCurve CreateCatenaryCurveThroughPoint(Point3d start, Point3d end, Vector3d vertical, Point3d point, bool useEqualLengths, int stencilDivisionCount, out Point3d apex, out double parameter, out double length, out double maxDeflection)
    {
      return CatenarySolver.ThroughPoint(start, end, vertical, point, useEqualLengths, stencilDivisionCount, out apex, out parameter, out length, out maxDeflection);
    }
    /// <summary>A catenary of the length from start to end; null when the length is not longer than the chord.</summary>
    public static NurbsCurve CreateCatenaryCurveFromLength(Point3d start, Point3d end, Vector3d vertical, double curveLength, bool useEqualLengths, int stencilDivisionCount, out Point3d apex, out double parameter, out double length, out double maxDeflection)
    {
      var curve = CatenarySolver.FromLength(start, end, vertical, curveLength, useEqualLengths, stencilDivisionCount, out apex, out parameter, out maxDeflection);
      length = curve == null ? 0 : curveLength;
      return curve;
    }
    /// <summary>A catenary of the parameter (y = a cosh(x / a)) from start to end.</summary>
    public static NurbsCurve CreateCatenaryCurveFromParameter(Point3d start, Point3d end, Vector3d vertical, double catenaryParameter, bool useEqualLengths, int stencilDivisionCount, out Point3d apex, out double parameter, out double length, out double maxDeflection)
    {
      var curve = CatenarySolver.FromParameter(start, end, vertical, catenaryParameter, useEqualLengths, stencilDivisionCount, out apex, out length, out maxDeflection);
      parameter = curve == null ? 0 : catenaryParameter;
      return curve;
    }
    /// <summary>A catenary from start to end whose lowest point lies at the height of the apex point.</summary>
    public static NurbsCurve CreateCatenaryCurveFromApex(Point3d start, Point3d end, Vector3d vertical, Point3d apexPoint, bool useEqualLengths, int stencilDivisionCount, out Point3d apex, out double parameter, out double length, out double maxDeflection)
    {
      return CatenarySolver.FromApex(start, end, vertical, apexPoint, useEqualLengths, stencilDivisionCount, out apex, out parameter, out length, out maxDeflection);
    }
    /// <summary>
    /// A curve from the end of curveA to the start of curveB: a line for positional continuity,
    /// else a cubic leaving and arriving along the end tangents, bulges scaling the tangent arms.
    /// </summary>
    public static Curve CreateBlendCurve(Curve curveA, Curve curveB, BlendContinuity continuity, double bulgeA, double bulgeB)
    {
      if (curveA == null || curveB == null) return null;
      var a = curveA.PointAtEnd; var b = curveB.PointAtStart;
      double dist = a.DistanceTo(b);
      if (dist <= RhinoMath.ZeroTolerance) return null;
      if (continuity == BlendContinuity.Position) return new LineCurve(a, b);
      var ta = curveA.TangentAtEnd; var tb = curveB.TangentAtStart;
      var pts = new[] { a, a + ta * (bulgeA * dist / 3.0), b - tb * (bulgeB * dist / 3.0), b };
      return NurbsCurve.Create(false, 3, pts);
    }
    /// <summary>Matching a curve end to another curve is not modelled: null.</summary>
    public static Curve[] CreateMatchCurve(Curve curve0, bool reverse0, BlendContinuity continuity, Curve curve1, bool reverse1, PreserveEnd preserve, bool average) { return null; }
    /// <summary>
    /// Offset in the plane: lines are moved sideways, arcs and circles change radius and polylines
    /// get sharp corners (also other curves that are polylines); other curves go through their points
    /// moved sideways at evenly spaced parameters (cubic, closed when the curve is).
    /// </summary>
    public Curve[] Offset(Plane plane, double distance, double tolerance, CurveOffsetCornerStyle cornerStyle)
    {
      if (this is LineCurve lc)
      {
        var side = Vector3d.CrossProduct(lc.Line.Direction, plane.ZAxis);
        if (!side.Unitize()) return null;
        var line = lc.Line; line.Transform(Geometry.Transform.Translation(side * distance));
        return new Curve[] { new LineCurve(line) };
      }
      if (this is ArcCurve ac)
      {
        var arc = ac.Arc;
        double sign = arc.Plane.ZAxis * plane.ZAxis >= 0 ? 1.0 : -1.0;
        arc.Radius = arc.Radius + sign * distance;
        if (arc.Radius <= RhinoMath.ZeroTolerance) return null;
        return new Curve[] { new ArcCurve(arc) };
      }
      if (this is PolylineCurve pc && pc.PointCount >= 2)
      {
        var pl = pc.ToPolyline();
        var lines = new List<Line>();
        for (int i = 0; i < pl.Count - 1; i++)
        {
          var side = Vector3d.CrossProduct(pl[i + 1] - pl[i], plane.ZAxis);
          if (!side.Unitize()) continue;
          var line = new Line(pl[i], pl[i + 1]); line.Transform(Geometry.Transform.Translation(side * distance));
          lines.Add(line);
        }
        if (lines.Count == 0) return null;
        var pts = new List<Point3d> { lines[0].From };
        for (int i = 0; i < lines.Count - 1; i++)
          pts.Add(Intersect.Intersection.LineLine(lines[i], lines[i + 1], out double s, out _) ? lines[i].PointAt(s) : lines[i].To);
        pts.Add(lines[lines.Count - 1].To);
        if (pc.IsClosed && lines.Count > 2 && Intersect.Intersection.LineLine(lines[lines.Count - 1], lines[0], out double sc, out _))
        {
          pts[0] = lines[lines.Count - 1].PointAt(sc);
          pts[pts.Count - 1] = pts[0];
        }
        return new Curve[] { new PolylineCurve(pts) };
      }
      if (TryGetPolyline(out Polyline corners) && corners.Count >= 2) return new PolylineCurve(corners).Offset(plane, distance, tolerance, cornerStyle);
      var d = Domain;
      var moved = new List<Point3d>();
      for (int i = 0; i <= Samples / 4; i++)
      {
        double t = d.ParameterAt(i / (Samples / 4.0));
        var side = Vector3d.CrossProduct(TangentAt(t), plane.ZAxis);
        if (!side.Unitize()) return null;
        moved.Add(PointAt(t) + side * distance);
      }
      if (IsClosed) moved[moved.Count - 1] = moved[0];
      var offset = CreateInterpolatedCurve(moved, 3, CurveKnotStyle.Chord);
      return offset == null ? null : new[] { offset };
    }
    /// <summary>
    /// The offset toward the location, in the curve's plane (world Z as the normal for a curve that is
    /// not planar), with corners kept sharp (see Offset); the profiles are the lines joining the ends of
    /// the curve and the offset, and the ribbon the two-rail sweep between them. No centre lines are
    /// made. Null when the curve cannot be offset.
    /// </summary>
    public Curve RibbonOffset(RibbonOffsetParameters parameters, out Curve[] centerlines, out Curve[] profiles, out Brep[] ribbons)
    {
      centerlines = new Curve[0]; profiles = null; ribbons = null;
      if (parameters == null) return null;
      if (!TryGetPlane(out Plane plane, parameters.OffsetTolerance)) plane = new Plane(PointAtStart, Vector3d.ZAxis);
      Curve offset = null;
      foreach (var sign in new[] { 1.0, -1.0 })
      {
        var c = Offset(plane, sign * parameters.OffsetDistance, parameters.OffsetTolerance, CurveOffsetCornerStyle.Sharp)?.FirstOrDefault();
        if (c == null) continue;
        if (offset == null || !parameters.OffsetLocation.IsValid) { offset = offset ?? c; continue; }
        offset.ClosestPoint(parameters.OffsetLocation, out double ta);
        c.ClosestPoint(parameters.OffsetLocation, out double tb);
        if (c.PointAt(tb).DistanceTo(parameters.OffsetLocation) < offset.PointAt(ta).DistanceTo(parameters.OffsetLocation)) offset = c;
      }
      if (offset == null) return null;
      profiles = new Curve[] { new LineCurve(PointAtStart, offset.PointAtStart), new LineCurve(PointAtEnd, offset.PointAtEnd) };
      ribbons = Brep.CreateFromSweep(this, offset, profiles, false, parameters.OffsetTolerance);
      return offset;
    }
    /// <summary>Pulls onto planar faces (a projection onto the face plane) and keeps the pieces on the face; other faces are not modelled (null).</summary>
    public static Curve[] PullToBrepFace(Curve curve, BrepFace face, double tolerance)
    {
      if (curve == null || face == null || !face.TryGetPlane(out Plane plane, tolerance)) return null;
      var c = (Curve)curve.Duplicate();
      if (!c.Transform(Geometry.Transform.PlanarProjection(plane))) return null;
      Func<double, bool> on = t => { plane.ClosestParameter(c.PointAt(t), out double u, out double v); return face.IsPointOnFace(u, v) != PointFaceRelation.Exterior; };
      var d = c.Domain;
      var pieces = new List<Curve>();
      for (int i = 0, start = -1; i <= Samples + 1; i++)
      {
        bool inside = i <= Samples && on(d.ParameterAt((double)i / Samples));
        if (inside && start < 0) start = i;
        if (inside || start < 0) continue;
        // the samples start..i-1 are on the face: the piece's ends are where the curve leaves it
        double t0 = start == 0 ? d.T0 : Crossing(on, d.ParameterAt((start - 1.0) / Samples), d.ParameterAt((double)start / Samples));
        double t1 = i > Samples ? d.T1 : Crossing(on, d.ParameterAt((double)i / Samples), d.ParameterAt((i - 1.0) / Samples));
        var piece = start == 0 && i > Samples ? c : Math.Abs(t1 - t0) > RhinoMath.ZeroTolerance ? c.Trim(t0, t1) : null;
        if (piece != null) pieces.Add(piece);
        start = -1;
      }
      return pieces.ToArray();
    }
    /// <summary>Between a parameter off the face and one on it, where the curve reaches the face.</summary>
    static double Crossing(Func<double, bool> on, double off, double at)
    {
      for (int k = 0; k < 50; k++) { double m = 0.5 * (off + at); if (on(m)) at = m; else off = m; }
      return at;
    }
    public Curve[] PullToBrepFace(BrepFace face, double tolerance) { return PullToBrepFace(this, face, tolerance); }
    /// <summary>Projection onto a brep is not modelled: null.</summary>
    public static Curve[] ProjectToBrep(Curve curve, Brep brep, Vector3d direction, double tolerance) { return null; }
    /// <summary>Offsetting on a surface is not modelled: null.</summary>
    public Curve[] OffsetOnSurface(BrepFace face, double distance, double fittingTolerance) { return null; }
    public Curve[] Split(double t)
    {
      var a = Trim(Domain.T0, t); var b = Trim(t, Domain.T1);
      if (a == null || b == null) return null;
      return new[] { a, b };
    }
    public bool ChangeDomain(Interval domain) { return SetDomain(domain); }
    internal virtual bool SetDomain(Interval domain) { Domain = domain; return true; }

    /// <summary>A curve of the degree through points spaced evenly along this one (eight spans a degree); null when the curve has no length.</summary>
    public Curve Fit(int degree, double fitTolerance, double angleTolerance)
    {
      var t = DivideByCount(8 * Math.Max(1, degree), true);
      return t == null ? null : CreateInterpolatedCurve(t.Select(PointAt), degree, CurveKnotStyle.Chord);
    }
    public static Curve CreateControlPointCurve(IEnumerable<Point3d> points, int degree) { return NurbsCurve.CreateFromPoints(points, degree); }
    public static Curve CreateControlPointCurve(IEnumerable<Point3d> points) { return CreateControlPointCurve(points, 3); }

    /// <summary>Joins curves whose ends meet within the tolerance, as polycurves.</summary>
    public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves) { return JoinCurves(inputCurves, RhinoMath.SqrtEpsilon, false); }
    public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves, double joinTolerance) { return JoinCurves(inputCurves, joinTolerance, false); }
    public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves, double joinTolerance, bool preserveDirection)
    {
      var pool = inputCurves.Where(c => c != null).Select(c => c.DuplicateCurve()).ToList();
      var result = new List<Curve>();
      while (pool.Count > 0)
      {
        var chain = new PolyCurve();
        chain.Append(pool[0]); pool.RemoveAt(0);
        bool grew = true;
        while (grew && !chain.IsClosed)
        {
          grew = false;
          for (int i = 0; i < pool.Count; i++)
          {
            var c = pool[i];
            if (c.PointAtStart.DistanceTo(chain.PointAtEnd) <= joinTolerance) { chain.Append(c); }
            else if (!preserveDirection && c.PointAtEnd.DistanceTo(chain.PointAtEnd) <= joinTolerance) { c.Reverse(); chain.Append(c); }
            else if (c.PointAtEnd.DistanceTo(chain.PointAtStart) <= joinTolerance) { chain.Prepend(c); }
            else if (!preserveDirection && c.PointAtStart.DistanceTo(chain.PointAtStart) <= joinTolerance) { c.Reverse(); chain.Prepend(c); }
            else continue;
            pool.RemoveAt(i); grew = true; break;
          }
        }
        result.Add(chain.SegmentCount == 1 ? chain.SegmentCurve(0) : chain);
      }
      return result.ToArray();
    }
  }
}
