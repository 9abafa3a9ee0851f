// Stand-in for the host's surface base: evaluation through its subclass, closest points by sampling.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public abstract class Surface : GeometryBase
  {
    const int Samples = 32;
    protected Surface() { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Surface;
    public override bool HasBrepForm => true;

    public abstract Interval Domain(int direction);
    /// <summary>The point at (u, v).</summary>
    internal abstract Point3d Evaluate(double u, double v);

    /// <summary>The profile swept along the vector: a sum surface of the profile and a line.</summary>
    public static Surface CreateExtrusion(Curve profile, Vector3d direction)
    {
      if (profile == null || !direction.IsValid || direction.IsZero) return null;
      return SumSurface.Create(profile, new LineCurve(profile.PointAtStart, profile.PointAtStart + direction));
    }

    public Point3d PointAt(double u, double v) { return Evaluate(u, v); }
    /// <summary>The curvature at (u, v); null where the surface has no normal there.</summary>
    public SurfaceCurvature CurvatureAt(double u, double v)
    {
      if (!Evaluate(u, v, 2, out Point3d p, out Vector3d[] d) || IsAtSingularity(u, v, false)) return null;
      return new SurfaceCurvature(u, v, p, d[0], d[1], d[2], d[3], d[4]);
    }
    /// <summary>True where the partial derivatives are parallel (or vanish), so the surface has no normal.</summary>
    public bool IsAtSingularity(double u, double v, bool exact)
    {
      if (!Evaluate(u, v, 1, out Point3d _, out Vector3d[] d)) return true;
      double cross = Vector3d.CrossProduct(d[0], d[1]).Length, scale = d[0].Length * d[1].Length;
      return scale == 0 || cross <= (exact ? 0 : RhinoMath.SqrtEpsilon) * scale;
    }
    public virtual Vector3d NormalAt(double u, double v)
    {
      var du = Domain(0); var dv = Domain(1);
      double hu = Math.Max(Math.Abs(du.Length) * 1e-6, 1e-12), hv = Math.Max(Math.Abs(dv.Length) * 1e-6, 1e-12);
      double u0 = Math.Max(du.Min, u - hu), u1 = Math.Min(du.Max, u + hu), v0 = Math.Max(dv.Min, v - hv), v1 = Math.Min(dv.Max, v + hv);
      var n = Vector3d.CrossProduct(Evaluate(u1, v) - Evaluate(u0, v), Evaluate(u, v1) - Evaluate(u, v0));
      n.Unitize();
      return n;
    }
    /// <summary>The point and, for numberDerivatives 1 or 2, the partial derivatives (Su, Sv; then Suu, Suv, Svv) by central differences.</summary>
    public bool Evaluate(double u, double v, int numberDerivatives, out Point3d point, out Vector3d[] derivatives)
    {
      point = Evaluate(u, v);
      derivatives = new Vector3d[numberDerivatives <= 0 ? 0 : numberDerivatives == 1 ? 2 : 5];
      if (numberDerivatives <= 0) return point.IsValid;
      var du = Domain(0); var dv = Domain(1);
      double hu = Math.Max(Math.Abs(du.Length) * 1e-4, 1e-10), hv = Math.Max(Math.Abs(dv.Length) * 1e-4, 1e-10);
      double u0 = Math.Max(du.Min, u - hu), u1 = Math.Min(du.Max, u + hu), v0 = Math.Max(dv.Min, v - hv), v1 = Math.Min(dv.Max, v + hv);
      derivatives[0] = (Evaluate(u1, v) - Evaluate(u0, v)) / (u1 - u0);
      derivatives[1] = (Evaluate(u, v1) - Evaluate(u, v0)) / (v1 - v0);
      if (numberDerivatives >= 2)
      {
        derivatives[2] = ((Evaluate(u1, v) - point) + (Evaluate(u0, v) - point)) / ((u1 - u) * (u - u0) > 0 ? (u1 - u) * (u - u0) : hu * hu);
        derivatives[3] = ((Evaluate(u1, v1) - Evaluate(u1, v0)) - (Evaluate(u0, v1) - Evaluate(u0, v0))) / ((u1 - u0) * (v1 - v0));
        derivatives[4] = ((Evaluate(u, v1) - point) + (Evaluate(u, v0) - point)) / ((v1 - v) * (v - v0) > 0 ? (v1 - v) * (v - v0) : hv * hv);
      }
      return point.IsValid;
    }
    public bool FrameAt(double u, double v, out Plane frame)
    {
      var du = Domain(0);
      double h = Math.Max(Math.Abs(du.Length) * 1e-6, 1e-12);
      var p = Evaluate(u, v);
      var x = Evaluate(Math.Min(du.Max, u + h), v) - Evaluate(Math.Max(du.Min, u - h), v);
      var n = NormalAt(u, v);
      frame = new Plane(p, x, Vector3d.CrossProduct(n, x));
      return frame.IsValid;
    }
    public virtual bool IsClosed(int direction) { return false; }
    /// <summary>A surface is solid when it closes in both directions (a sphere, a torus).</summary>
    public bool IsSolid => IsClosed(0) && IsClosed(1);
    /// <summary>The number of spans in the direction: one for a surface without knots.</summary>
    public virtual int SpanCount(int direction) { return 1; }
    /// <summary>The span boundaries in the direction (SpanCount + 1 values): the domain's ends for a surface without knots.</summary>
    public virtual double[] GetSpanVector(int direction) { var d = Domain(direction); return new[] { d.T0, d.T1 }; }
    /// <summary>The degree in the direction, of the NURBS form (1 where there is none).</summary>
    public int Degree(int direction) { return ToNurbsSurface()?.Degree(direction) ?? 1; }
    /// <summary>True when the side (0 south, 1 east, 2 north, 3 west) collapses to a point.</summary>
    public bool IsSingular(int side)
    {
      var du = Domain(0); var dv = Domain(1);
      Point3d a, b;
      switch (side)
      {
        case 0: a = Evaluate(du.T0, dv.T0); b = Evaluate(du.T1, dv.T0); break;
        case 1: a = Evaluate(du.T1, dv.T0); b = Evaluate(du.T1, dv.T1); break;
        case 2: a = Evaluate(du.T0, dv.T1); b = Evaluate(du.T1, dv.T1); break;
        case 3: a = Evaluate(du.T0, dv.T0); b = Evaluate(du.T0, dv.T1); break;
        default: return false;
      }
      if (a.DistanceTo(b) > RhinoMath.ZeroTolerance) return false;
      var mid = side == 0 ? Evaluate(du.Mid, dv.T0) : side == 1 ? Evaluate(du.T1, dv.Mid) : side == 2 ? Evaluate(du.Mid, dv.T1) : Evaluate(du.T0, dv.Mid);
      return mid.DistanceTo(a) <= RhinoMath.ZeroTolerance;
    }
    /// <summary>Changes the parameter interval of the direction; the shape stays.</summary>
    public virtual bool SetDomain(int direction, Interval domain) { return false; }
    public virtual bool IsPeriodic(int direction) { return false; }
    public virtual bool IsPlanar() { return IsPlanar(RhinoMath.ZeroTolerance); }
    public virtual bool IsPlanar(double tolerance) { return TryGetPlane(out _, tolerance); }
    public bool TryGetPlane(out Plane plane) { return TryGetPlane(out plane, RhinoMath.ZeroTolerance); }
    public virtual bool TryGetPlane(out Plane plane, double tolerance)
    {
      var du = Domain(0); var dv = Domain(1);
      var pts = new List<Point3d>();
      for (int i = 0; i <= 4; i++) for (int j = 0; j <= 4; j++) pts.Add(Evaluate(du.ParameterAt(i / 4.0), dv.ParameterAt(j / 4.0)));
      FrameAt(du.Mid, dv.Mid, out plane);
      foreach (var p in pts) if (Math.Abs(plane.DistanceTo(p)) > Math.Max(tolerance, RhinoMath.SqrtEpsilon)) return false;
      return plane.IsValid;
    }

    public bool TryGetSphere(out Sphere sphere) { return TryGetSphere(out sphere, RhinoMath.ZeroTolerance); }
    /// <summary>Fits a sphere through sampled points and accepts it when all lie on it within the tolerance.</summary>
    public bool TryGetSphere(out Sphere sphere, double tolerance)
    {
      sphere = Sphere.Unset;
      var du = Domain(0); var dv = Domain(1);
      var pts = new List<Point3d>();
      for (int i = 0; i <= 6; i++) for (int j = 0; j <= 6; j++) pts.Add(Evaluate(du.ParameterAt(i / 6.0), dv.ParameterAt(j / 6.0)));
      var fit = Sphere.FitSphereToPoints(pts);
      if (!fit.IsValid) return false;
      var center = fit.Center; double radius = fit.Radius;
      double tol = Math.Max(tolerance, RhinoMath.SqrtEpsilon * radius);
      foreach (var p in pts) if (Math.Abs(p.DistanceTo(center) - radius) > tol) return false;
      sphere = fit;
      return true;
    }

    public bool ClosestPoint(Point3d testPoint, out double u, out double v)
    {
      var du = Domain(0); var dv = Domain(1);
      double best = double.MaxValue; u = du.Min; v = dv.Min;
      for (int i = 0; i <= Samples; i++)
        for (int j = 0; j <= Samples; j++)
        {
          double s = du.ParameterAt((double)i / Samples), t = dv.ParameterAt((double)j / Samples);
          double d = Evaluate(s, t).DistanceTo(testPoint);
          if (d < best) { best = d; u = s; v = t; }
        }
      double stepU = du.Length / Samples, stepV = dv.Length / Samples;
      for (int k = 0; k < 40; k++)
      {
        stepU *= 0.5; stepV *= 0.5;
        for (int i = -1; i <= 1; i++)
          for (int j = -1; j <= 1; j++)
          {
            double s = Math.Max(du.Min, Math.Min(du.Max, u + i * stepU)), t = Math.Max(dv.Min, Math.Min(dv.Max, v + j * stepV));
            double d = Evaluate(s, t).DistanceTo(testPoint);
            if (d < best) { best = d; u = s; v = t; }
          }
      }
      return true;
    }

    internal override IEnumerable<Point3d> DefiningPoints()
    {
      var du = Domain(0); var dv = Domain(1);
      for (int i = 0; i <= Samples; i++) for (int j = 0; j <= Samples; j++) yield return Evaluate(du.ParameterAt((double)i / Samples), dv.ParameterAt((double)j / Samples));
    }

    /// <summary>The iso-curve at the constant parameter, sampled as a polyline.</summary>
    /// <summary>Shortest paths over a surface are not modelled: null.</summary>
    public Curve ShortPath(Point2d start, Point2d end, double tolerance) { return null; }
    /// <summary>A curve through the surface's points at the (u, v) pairs, interpolated in space: it lies on the surface where the surface is flat.</summary>
    public Curve InterpolatedCurveOnSurfaceUV(IEnumerable<Point2d> points, double tolerance) { return points == null ? null : Curve.CreateInterpolatedCurve(System.Linq.Enumerable.Select(points, p => PointAt(p.X, p.Y)), 3); }
    public Curve IsoCurve(int direction, double constantParameter)
    {
      var d = Domain(direction == 0 ? 0 : 1);
      var pts = new Polyline();
      for (int i = 0; i <= Samples; i++)
      {
        double t = d.ParameterAt((double)i / Samples);
        pts.Add(direction == 0 ? Evaluate(t, constantParameter) : Evaluate(constantParameter, t));
      }
      return new PolylineCurve(pts);
    }
    public Surface DuplicateSurface() { return (Surface)Duplicate(); }
    /// <summary>A copy with u and v swapped; null where the surface type cannot swap them.</summary>
    public virtual Surface Transpose(bool setTransposedFlag) { return null; }
    /// <summary>The surface with the parameter of the direction running the other way (its normal turned over): this one when in place, else a copy; null where the surface type cannot reverse.</summary>
    public Surface Reverse(int direction, bool inPlace)
    {
      var surface = inPlace ? this : DuplicateSurface();
      return surface.ReverseDirection(direction) ? surface : null;
    }
    internal virtual bool ReverseDirection(int direction) { return false; }
    /// <summary>Only planar rectangles have a boundary representation here.</summary>
    public virtual Brep ToBrep() { return null; }
    /// <summary>The NURBS form; null for surfaces that have none here.</summary>
    public virtual NurbsSurface ToNurbsSurface() { return null; }
    /// <summary>0 when the surface has no NURBS form, 1 when it is one, 2 when it converts to one.</summary>
    public int HasNurbsForm() { return this is NurbsSurface ? 1 : ToNurbsSurface() != null ? 2 : 0; }
  }
}
