using System;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// The biarc blend between the picked ends of two curves, and the point getter that moves its ends
  /// along the curves or sets the ratio of its control polygon legs. The control polygon runs from
  /// Point0 along the first curve's end tangent (leg a), across to the point behind Point1 on the
  /// second curve's start tangent (leg b), then to Point1; the ratio is a / b and the arcs meet on
  /// the middle leg at a / (a + b).
  /// </summary>
  public class GetArcBlendRatio : Rhino.Input.Custom.GetPoint
  {
    public enum PointsOnCurvesModes { StartPoint, EndPoint, MidPoint }

    readonly Curve m_crv0;
    readonly Curve m_crv1;

    public GetArcBlendRatio(Rhino.DocObjects.ObjRef objRef0, Rhino.DocObjects.ObjRef objRef1)
    {
      m_crv0 = objRef0.CurveParameter(out var t0) ?? objRef0.Curve();
      m_crv1 = objRef1.CurveParameter(out var t1) ?? objRef1.Curve();
      // The blend starts at the end of the first curve nearest its pick and ends at the end of the
      // second curve nearest its pick.
      Rev0 = RhinoMathIsValid(t0) && Math.Abs(t0 - m_crv0.Domain.T0) < Math.Abs(t0 - m_crv0.Domain.T1);
      Rev1 = !(RhinoMathIsValid(t1) && Math.Abs(t1 - m_crv1.Domain.T0) < Math.Abs(t1 - m_crv1.Domain.T1));
      UpdateStart(Rev0 ? m_crv0.Domain.T0 : m_crv0.Domain.T1);
      UpdateEnd(Rev1 ? m_crv1.Domain.T1 : m_crv1.Domain.T0);
    }

    static bool RhinoMathIsValid(double t) { return Rhino.RhinoMath.IsValidDouble(t); }

    public PointsOnCurvesModes Mode { get; set; }
    public bool AutoRatio { get; set; }
    public double RadiusDifference { get; set; }
    /// <summary>Picks the other root of the biarc equation (the arcs turning the long way).</summary>
    public bool Alternate { get; set; }
    /// <summary>True when the blend starts at the first curve's start (its trimmed copy runs the other way).</summary>
    public bool Rev0 { get; }
    /// <summary>True when the blend ends at the second curve's end.</summary>
    public bool Rev1 { get; }
    public Point3d Point0 { get; private set; }
    public Point3d Point1 { get; private set; }
    /// <summary>The blend's direction at Point0 (out of the first curve) and at Point1 (into the second).</summary>
    Vector3d m_tan0, m_tan1;
    /// <summary>The first curve up to the blend start, and the second from the blend end.</summary>
    public Curve Curve0Copy { get; private set; }
    public Curve Curve1Copy { get; private set; }

    public void UpdateStart(double t)
    {
      Point0 = m_crv0.PointAt(t);
      m_tan0 = m_crv0.TangentAt(t);
      if (Rev0) m_tan0.Reverse();
      var d = m_crv0.Domain;
      Curve0Copy = (Rev0 ? t <= d.T0 : t >= d.T1) ? m_crv0.DuplicateCurve() : (Rev0 ? m_crv0.Trim(t, d.T1) : m_crv0.Trim(d.T0, t));
    }

    public void UpdateEnd(double t)
    {
      Point1 = m_crv1.PointAt(t);
      m_tan1 = m_crv1.TangentAt(t);
      if (Rev1) m_tan1.Reverse();
      var d = m_crv1.Domain;
      Curve1Copy = (Rev1 ? t >= d.T1 : t <= d.T0) ? m_crv1.DuplicateCurve() : (Rev1 ? m_crv1.Trim(d.T0, t) : m_crv1.Trim(t, d.T1));
    }

    /// <summary>
    /// The roots b of |v - r b T0 - b T1|^2 = ((r + 1) b)^2, v = Point1 - Point0: legs of lengths r b
    /// and b whose middle leg is as long as the two together. Two roots unless the tangents agree.
    /// </summary>
    int Roots(double ratio, out double b0, out double b1)
    {
      b0 = b1 = 0.0;
      var v = Point1 - Point0;
      var w = ratio * m_tan0 + m_tan1;
      double a = 2.0 * ratio * (m_tan0 * m_tan1 - 1.0);
      double bq = -2.0 * (v * w);
      double c = v * v;
      if (Math.Abs(a) < Rhino.RhinoMath.ZeroTolerance)
      {
        if (Math.Abs(bq) < Rhino.RhinoMath.ZeroTolerance) return 0;
        b0 = b1 = -c / bq;
        return 1;
      }
      double disc = bq * bq - 4.0 * a * c;
      if (disc < 0.0) return 0;
      double s = Math.Sqrt(disc);
      b0 = (-bq - s) / (2.0 * a);
      b1 = (-bq + s) / (2.0 * a);
      // The first root is the one with positive legs (the short blend).
      if (b0 < b1) { var x = b0; b0 = b1; b1 = x; }
      return Math.Abs(b0 - b1) > Rhino.RhinoMath.ZeroTolerance ? 2 : 1;
    }

    public bool HasTwoSolutions(double ratio) { return Roots(ratio, out _, out _) == 2; }

    public bool CreateBiArc(double ratio, out Arc arc0, out Arc arc1)
    {
      arc0 = arc1 = Arc.Unset;
      int n = Roots(ratio, out var b0, out var b1);
      if (n == 0) return false;
      double b = (Alternate && n == 2) ? b1 : b0;
      if (Math.Abs(b) < Rhino.RhinoMath.ZeroTolerance) return false;
      var q0 = Point0 + ratio * b * m_tan0;
      var q1 = Point1 - b * m_tan1;
      var join = q0 + (q1 - q0) * (ratio / (1.0 + ratio));
      // The long-way arcs of the other root still leave Point0 along its tangent; the second arc
      // leaves the join along the first arc's end tangent.
      arc0 = new Arc(Point0, m_tan0, join);
      if (!arc0.IsValid) return false;
      // An arc's end tangent is its start tangent mirrored in the chord's normal.
      var chord = join - Point0;
      chord.Unitize();
      arc1 = new Arc(join, 2.0 * (m_tan0 * chord) * chord - m_tan0, Point1);
      return arc0.IsValid && arc1.IsValid;
    }

    /// <summary>Sets the ratio whose arcs differ in radius (first less second) by the difference, as near as it gets.</summary>
    public void Automatic(ref double ratio, double radiusDifference)
    {
      Func<double, double> f = lr => CreateBiArc(Math.Exp(lr), out var a0, out var a1) ? a0.Radius - a1.Radius - radiusDifference : double.NaN;
      double best = Math.Log(ratio > 0.0 ? ratio : 1.0), best_err = Math.Abs(f(best));
      if (double.IsNaN(best_err)) best_err = double.MaxValue;
      // Scan the ratios from 1/1000 to 1000 for the closest and for a sign change, then bisect.
      double lo = Math.Log(1e-3), hi = Math.Log(1e3), step = (hi - lo) / 200.0;
      double prev_x = lo, prev = f(lo);
      for (int i = 0; i <= 200; i++)
      {
        double x = lo + i * step, y = f(x);
        if (double.IsNaN(y)) { prev = y; prev_x = x; continue; }
        if (Math.Abs(y) < best_err) { best = x; best_err = Math.Abs(y); }
        if (!double.IsNaN(prev) && i > 0 && Math.Sign(prev) != Math.Sign(y))
        {
          double x0 = prev_x, x1 = x, y0 = prev;
          for (int k = 0; k < 100; k++)
          {
            double xm = 0.5 * (x0 + x1), ym = f(xm);
            if (double.IsNaN(ym)) break;
            if (Math.Abs(ym) < best_err) { best = xm; best_err = Math.Abs(ym); }
            if (Math.Sign(ym) == Math.Sign(y0)) { x0 = xm; y0 = ym; } else x1 = xm;
          }
        }
        prev = y; prev_x = x;
      }
      ratio = Math.Exp(best);
    }

    /// <summary>The ratio of the handle at the point: s / (1 - s) for its place s along Point0 to Point1.</summary>
    public double CalcRatio(Point3d point)
    {
      var l = new Line(Point0, Point1);
      double s = Math.Max(0.0, Math.Min(1.0, l.ClosestParameter(point)));
      if (s >= 1.0 - Rhino.RhinoMath.ZeroTolerance || s <= Rhino.RhinoMath.ZeroTolerance) return 1.0;
      return s / (1.0 - s);
    }
  }
}
