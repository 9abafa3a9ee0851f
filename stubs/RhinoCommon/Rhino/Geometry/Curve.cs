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
    public bool ClosestPoint(Point3d testPoint, out double t, double maximumDistance)
    {
      ClosestPoint(testPoint, out t);
      return maximumDistance <= 0 || Evaluate(t).DistanceTo(testPoint) <= maximumDistance;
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
    public virtual NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromPoints(Sample(64), 1); }
    public virtual Curve Trim(double t0, double t1) { return null; }
    public Curve Trim(Interval domain) { return Trim(domain.T0, domain.T1); }
    public Curve[] Split(double t)
    {
      var a = Trim(Domain.T0, t); var b = Trim(t, Domain.T1);
      if (a == null || b == null) return null;
      return new[] { a, b };
    }
    public bool ChangeDomain(Interval domain) { return SetDomain(domain); }
    internal virtual bool SetDomain(Interval domain) { Domain = domain; return true; }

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
