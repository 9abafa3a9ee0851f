// Stand-in for the host's native surface refitting (refit a trimmed edge, split and refit a surface
// along a curve, fit a curve to a surface): the curve or edge is sampled, mapped into the surface's
// (u, v) parameters, and the new surfaces and curves are interpolated on the knots asked for.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  internal static class RefitTools
  {
    const int Samples = 64;

    /// <summary>A sample of a curve: its point, where it lands on the surface, its (u, v) there and whether it lands on the surface.</summary>
    internal struct Sample
    {
      public Point3d Point, OnSurface;
      public Point2d UV;
      public bool Inside;
    }

    /// <summary>The result of fitting across a surface along a curve.</summary>
    internal sealed class AcrossFit
    {
      public int Direction = -1, Degree;
      public NurbsSurface Lower, Upper;
      public NurbsCurve Edge;
      public Curve Trim;
      public double Fit = double.NaN;
    }

    /// <summary>The curve sampled and projected along the direction onto the surface (pulled to its closest point when the direction is zero).</summary>
    internal static List<Sample> Project(Curve curve, Surface surface, Vector3d direction, double tolerance)
    {
      var result = new List<Sample>();
      var d = curve.Domain;
      bool planar = surface.TryGetPlane(out Plane plane, Math.Max(tolerance, RhinoMath.SqrtEpsilon));
      for (int i = 0; i <= Samples; i++)
      {
        var p = curve.PointAt(d.ParameterAt((double)i / Samples));
        var target = p;
        if (!direction.IsZero && planar)
        {
          double den = direction * plane.ZAxis;
          if (Math.Abs(den) < RhinoMath.ZeroTolerance) continue;
          target = p + direction * (((plane.Origin - p) * plane.ZAxis) / den);
        }
        surface.ClosestPoint(target, out double u, out double v);
        var on = surface.PointAt(u, v);
        // on the surface when the target lies over the closest point, along the normal there (not past a side)
        var gap = target - on;
        var normal = surface.NormalAt(u, v);
        var sideways = gap - normal * (gap * normal);
        result.Add(new Sample { Point = p, OnSurface = on, UV = new Point2d(u, v), Inside = sideways.Length <= Math.Max(tolerance, RhinoMath.SqrtEpsilon) * 10 });
      }
      return result;
    }

    /// <summary>
    /// The direction (0 u, 1 v) in which the samples cross the surface from one side to the other without
    /// turning back; -1 when they do not. Samples off the surface may only lead in or trail out.
    /// </summary>
    internal static int TraverseDirection(IList<Sample> samples, Surface surface, double tolerance)
    {
      int first = -1, last = -1;
      for (int i = 0; i < samples.Count; i++) if (samples[i].Inside) { if (first < 0) first = i; last = i; }
      if (first < 0) return -1;
      for (int i = first; i <= last; i++) if (!samples[i].Inside) return -1;
      // the samples just off the surface before and after land on the sides the curve crosses
      int from = Math.Max(0, first - 1), to = Math.Min(samples.Count - 1, last + 1);
      var inside = samples.Skip(from).Take(to - from + 1).ToList();
      for (int dir = 0; dir < 2; dir++)
      {
        var along = surface.Domain(dir);
        double tol = Math.Max(tolerance, RhinoMath.SqrtEpsilon * Math.Max(1, along.Length));
        var a = inside.Select(s => dir == 0 ? s.UV.X : s.UV.Y).ToList();
        if (a.Min() > along.Min + tol || a.Max() < along.Max - tol) continue;
        bool increasing = a[a.Count - 1] >= a[0], monotone = true;
        for (int i = 1; i < a.Count && monotone; i++) monotone = increasing ? a[i] >= a[i - 1] - tol : a[i] <= a[i - 1] + tol;
        if (monotone) return dir;
      }
      return -1;
    }

    /// <summary>The samples as a function of the parameter along the direction: the parameter across, and the sample's offset from the surface.</summary>
    static Func<double, (double across, Vector3d offset)> AcrossAt(IList<Sample> samples, int dir)
    {
      var s = samples.Where(x => x.Inside).OrderBy(x => dir == 0 ? x.UV.X : x.UV.Y).ToList();
      double A(Sample x) => dir == 0 ? x.UV.X : x.UV.Y;
      double B(Sample x) => dir == 0 ? x.UV.Y : x.UV.X;
      // between samples linearly, and past the first and last ones along their end segments
      return a =>
      {
        if (s.Count == 1) return (B(s[0]), s[0].Point - s[0].OnSurface);
        int i = 1;
        while (i < s.Count - 1 && a > A(s[i])) i++;
        double len = A(s[i]) - A(s[i - 1]);
        double w = len <= 0 ? 0 : (a - A(s[i - 1])) / len;
        return (B(s[i - 1]) + w * (B(s[i]) - B(s[i - 1])), (s[i - 1].Point - s[i - 1].OnSurface) * (1 - w) + (s[i].Point - s[i].OnSurface) * w);
      };
    }

    /// <summary>The knots along the direction: the surface's own span knots and the added ones (given as 0 to 1 over the domain).</summary>
    static double[] KnotsAlong(Surface surface, int dir, int order, IEnumerable<double> normalizedKnots)
    {
      var along = surface.Domain(dir);
      var spans = surface.GetSpanVector(dir);
      var interior = spans.Skip(1).Take(spans.Length - 2).ToList();
      var added = (normalizedKnots ?? Enumerable.Empty<double>()).Select(t => along.ParameterAt(t));
      foreach (var k in added) if (!interior.Any(x => Math.Abs(x - k) <= RhinoMath.SqrtEpsilon * Math.Max(1, along.Length))) interior.Add(k);
      return BSplineFit.ClampedKnots(order, along, interior);
    }

    /// <summary>A surface over the part of the surface between a side (low or high across) and the curve through the samples; with the offsets, it meets the samples' own points.</summary>
    static NurbsSurface SideFit(Surface surface, int dir, Func<double, (double across, Vector3d offset)> at, bool low, bool withOffset, int order, double[] knots)
    {
      var across = surface.Domain(1 - dir);
      int crossOrder = Math.Max(1, surface.Degree(1 - dir)) + 1;
      var crossKnots = BSplineFit.ClampedKnots(crossOrder, across, new double[0]);
      Point3d F(double a, double b)
      {
        var (c, offset) = at(a);
        double w = across.NormalizedParameterAt(b);
        double x = low ? across.Min + w * (c - across.Min) : c + w * (across.Max - c);
        var p = dir == 0 ? surface.PointAt(a, x) : surface.PointAt(x, a);
        return withOffset ? p + offset * (low ? w : 1 - w) : p;
      }
      return dir == 0
        ? BSplineFit.FitSurface((u, v) => F(u, v), order, knots, crossOrder, crossKnots)
        : BSplineFit.FitSurface((u, v) => F(v, u), crossOrder, crossKnots, order, knots);
    }

    /// <summary>
    /// Splits the surface along the curve and fits both sides, with the degree the surface has along
    /// the curve and the added knots; null direction (-1) when the curve does not cross the surface.
    /// </summary>
    internal static AcrossFit FitAcross(Surface surface, Curve curve, Vector3d direction, bool meetCurve, IEnumerable<double> normalizedKnots, double tolerance, bool sides)
    {
      var result = new AcrossFit();
      var samples = Project(curve, surface, direction, tolerance);
      var inside = samples.Where(s => s.Inside).Select(s => s.OnSurface).ToList();
      if (inside.Count > 1) result.Trim = new PolylineCurve(inside);
      int dir = TraverseDirection(samples, surface, tolerance);
      if (dir < 0) return result;
      result.Direction = dir;
      int order = Math.Max(1, surface.Degree(dir)) + 1;
      result.Degree = order - 1;
      var knots = KnotsAlong(surface, dir, order, normalizedKnots);
      var at = AcrossAt(samples, dir);
      Point3d E(double a)
      {
        var (c, offset) = at(a);
        var p = dir == 0 ? surface.PointAt(a, c) : surface.PointAt(c, a);
        return meetCurve ? p + offset : p;
      }
      result.Edge = BSplineFit.FitCurve(E, order, knots);
      if (sides)
      {
        result.Lower = SideFit(surface, dir, at, true, meetCurve, order, knots);
        result.Upper = SideFit(surface, dir, at, false, meetCurve, order, knots);
      }
      result.Fit = result.Trim != null ? MaxDeviation(result.Trim, result.Edge, out _) : double.NaN;
      return result;
    }

    /// <summary>
    /// Refits the face's surface so the trimmed edge becomes its side: the new surface runs from the far
    /// side of the face's surface to the edge, with the degree (at least the surface's) and added knots.
    /// </summary>
    internal static NurbsSurface RefitTrim(BrepFace face, Curve edge, IEnumerable<double> normalizedKnots, int degree, double tolerance, ref Line deviation, ref RefitTrimFailure failure, out int direction)
    {
      direction = -1;
      var surface = face.UnderlyingSurface();
      var samples = Project(edge, surface, Vector3d.Zero, tolerance);
      int dir = TraverseDirection(samples, surface, tolerance);
      if (dir < 0) { failure = RefitTrimFailure.EdgeDoesNotSpanSurface; return null; }
      direction = dir;
      var at = AcrossAt(samples, dir);
      Interval along = surface.Domain(dir), across = surface.Domain(1 - dir);
      double tol = Math.Max(tolerance, RhinoMath.SqrtEpsilon * Math.Max(1, Math.Max(along.Length, across.Length)));
      // the face lies on the side of the edge its corners are on
      var corners = face.OuterLoop.To3dCurve().TryGetPolyline(out Polyline loop) ? loop.Take(loop.Count - 1).ToList() : new List<Point3d>();
      var uvs = corners.Select(p => { surface.ClosestPoint(p, out double u, out double v); return dir == 0 ? new Point2d(u, v) : new Point2d(v, u); }).ToList();
      double side = uvs.Sum(p => p.Y - at(p.X).across);
      bool low = side < 0;
      // the face's other edges must lie on the surface's sides that stay
      for (int i = 0; i < uvs.Count; i++)
      {
        Point2d a = uvs[i], b = uvs[(i + 1) % uvs.Count];
        bool onEdge(Point2d p) => Math.Abs(p.Y - at(p.X).across) <= tol;
        if (onEdge(a) && onEdge(b)) continue;
        bool onSide(Point2d p, Point2d q, double x, bool alongAxis) => alongAxis ? Math.Abs(p.X - x) <= tol && Math.Abs(q.X - x) <= tol : Math.Abs(p.Y - x) <= tol && Math.Abs(q.Y - x) <= tol;
        if (onSide(a, b, along.Min, true) || onSide(a, b, along.Max, true) || onSide(a, b, low ? across.Min : across.Max, false)) continue;
        failure = RefitTrimFailure.OtherEdgesInvalid;
        return null;
      }
      int order = Math.Max(Math.Max(1, degree), surface.Degree(dir)) + 1;
      var refit = SideFit(surface, dir, at, low, false, order, KnotsAlong(surface, dir, order, normalizedKnots));
      // the largest distance from the edge to the refit's side along it
      double max = -1;
      for (int i = 0; i <= Samples; i++)
      {
        var p = edge.PointAt(edge.Domain.ParameterAt((double)i / Samples));
        surface.ClosestPoint(p, out double u, out double v);
        double a = dir == 0 ? u : v, b = low ? across.Max : across.Min;
        var q = dir == 0 ? refit.PointAt(a, b) : refit.PointAt(b, a);
        if (p.DistanceTo(q) > max) { max = p.DistanceTo(q); deviation = new Line(p, q); }
      }
      failure = RefitTrimFailure.None;
      return refit;
    }

    /// <summary>The surface cut at its knots in the direction into single-span (Bezier) pieces.</summary>
    internal static List<NurbsSurface> BezierPieces(NurbsSurface surface, int dir)
    {
      var spans = surface.GetSpanVector(dir);
      var pieces = new List<NurbsSurface>();
      int order = dir == 0 ? surface.OrderU : surface.OrderV;
      var other = dir == 0 ? surface.m_knots_v : surface.m_knots_u;
      int otherOrder = dir == 0 ? surface.OrderV : surface.OrderU;
      for (int i = 0; i + 1 < spans.Length; i++)
      {
        var knots = BSplineFit.ClampedKnots(order, new Interval(spans[i], spans[i + 1]), new double[0]);
        pieces.Add(dir == 0
          ? BSplineFit.FitSurface((u, v) => surface.EvaluateHomogeneous(u, v), order, knots, otherOrder, other)
          : BSplineFit.FitSurface((u, v) => surface.EvaluateHomogeneous(u, v), otherOrder, other, order, knots));
      }
      return pieces;
    }

    /// <summary>The curve cut at its knots into single-span (Bezier) pieces.</summary>
    internal static List<Curve> BezierPieces(NurbsCurve curve)
    {
      var breaks = new List<double> { curve.Domain.T0 };
      breaks.AddRange(BSplineFit.InteriorValues(curve.m_knots, curve.Order));
      breaks.Add(curve.Domain.T1);
      var pieces = new List<Curve>();
      for (int i = 0; i + 1 < breaks.Count; i++)
        pieces.Add(BSplineFit.FitCurve(curve.PointAt, curve.Order, BSplineFit.ClampedKnots(curve.Order, new Interval(breaks[i], breaks[i + 1]), new double[0])));
      return pieces;
    }

    /// <summary>The largest distance from the curve to the reference curve, and the line it is measured along.</summary>
    internal static double MaxDeviation(Curve reference, Curve curve, out Line line)
    {
      double max = double.NaN;
      line = Line.Unset;
      var d = curve.Domain;
      for (int i = 0; i <= Samples; i++)
      {
        var p = curve.PointAt(d.ParameterAt((double)i / Samples));
        if (!reference.ClosestPoint(p, out double t)) continue;
        var q = reference.PointAt(t);
        if (double.IsNaN(max) || p.DistanceTo(q) > max) { max = p.DistanceTo(q); line = new Line(q, p); }
      }
      return max;
    }
  }
}
