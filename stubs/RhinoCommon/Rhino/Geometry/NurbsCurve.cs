// Stand-in for the host's NURBS curve: control points, weights and knots, evaluated by de Boor's algorithm.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public partial class NurbsCurve : Curve
  {
    internal int m_order;
    internal Point4d[] m_cv;      // weighted (x*w, y*w, z*w, w)
    internal double[] m_knots;    // order + count - 2 knots

    public NurbsCurve(int degree, int pointCount) : this(3, false, degree + 1, pointCount) { }
    /// <summary>
    /// The dimension and rational arguments are ignored in this stub: every weight starts at 1, and
    /// IsRational only looks at the weights, so it stays false until a weight changes. RhinoCommon
    /// instead makes a rational curve when rational is true, even with all weights equal to 1.
    /// </summary>
    public NurbsCurve(int dimension, bool rational, int order, int pointCount)
    {
      m_order = order;
      m_cv = new Point4d[pointCount];
      for (int i = 0; i < pointCount; i++) m_cv[i] = new Point4d(0, 0, 0, 1);
      m_knots = new double[order + pointCount - 2];
      int n = m_knots.Length;
      for (int i = 0; i < n; i++)
      {
        // clamped uniform knots
        double v = i < order - 1 ? 0 : i >= n - (order - 1) ? pointCount - order + 1 : i - (order - 2);
        m_knots[i] = v;
      }
    }
    public NurbsCurve(NurbsCurve other)
    {
      m_order = other.m_order; m_cv = (Point4d[])other.m_cv.Clone(); m_knots = (double[])other.m_knots.Clone();
      SourceEllipse = other.SourceEllipse;
    }

    public int Order => m_order;
    public override int Degree => m_order - 1;
    public bool IsRational => m_cv.Any(p => p.W != 1.0);
    public override int SpanCount => Math.Max(0, m_cv.Length - m_order + 1);
    public Collections.NurbsCurvePointList Points => new Collections.NurbsCurvePointList(this);
    public Collections.NurbsCurveKnotList Knots => new Collections.NurbsCurveKnotList(this);
    /// <summary>The Greville abscissa of control point index: the average of its degree knots.</summary>
    public double GrevilleParameter(int index)
    {
      if (index < 0 || index >= m_cv.Length) return RhinoMath.UnsetValue;
      double sum = 0;
      for (int i = index; i < index + Degree; i++) sum += m_knots[i];
      return sum / Degree;
    }
    /// <summary>The curve point at the Greville abscissa of control point index.</summary>
    public Point3d GrevillePoint(int index) { return PointAt(GrevilleParameter(index)); }
    internal override IEnumerable<double> BreakParameters()
    {
      var d = Domain;
      for (int i = 0; i < m_knots.Length; i++)
        if (m_knots[i] > d.Min && m_knots[i] < d.Max && (i == 0 || m_knots[i] != m_knots[i - 1])) yield return m_knots[i];
    }
    public override Interval Domain
    {
      get { return new Interval(m_knots[m_order - 2], m_knots[m_cv.Length - 1]); }
      set { SetDomain(value); }
    }
    internal override bool SetDomain(Interval domain)
    {
      var d = Domain;
      if (d.Length == 0 || domain.Length == 0) return false;
      for (int i = 0; i < m_knots.Length; i++) m_knots[i] = domain.ParameterAt(d.NormalizedParameterAt(m_knots[i]));
      return true;
    }
    public override bool IsValid => base.IsValid && m_cv.Length >= m_order && m_order >= 2;

    internal override Point3d Evaluate(double t)
    {
      int p = m_order - 1;
      int n = m_cv.Length;
      // full knot vector with the two superfluous end knots
      var U = new double[n + p + 1];
      U[0] = m_knots[0];
      Array.Copy(m_knots, 0, U, 1, m_knots.Length);
      U[U.Length - 1] = m_knots[m_knots.Length - 1];
      var d = Domain;
      t = Math.Max(d.Min, Math.Min(d.Max, t));
      int k = p;
      while (k < n - 1 && t >= U[k + 1]) k++;
      var dd = new Point4d[p + 1];
      for (int j = 0; j <= p; j++) dd[j] = m_cv[j + k - p];
      for (int r = 1; r <= p; r++)
        for (int j = p; j >= r; j--)
        {
          double den = U[j + 1 + k - r] - U[j + k - p];
          double a = den == 0 ? 0 : (t - U[j + k - p]) / den;
          dd[j] = new Point4d((1 - a) * dd[j - 1].X + a * dd[j].X, (1 - a) * dd[j - 1].Y + a * dd[j].Y, (1 - a) * dd[j - 1].Z + a * dd[j].Z, (1 - a) * dd[j - 1].W + a * dd[j].W);
        }
      return new Point3d(dd[p]);
    }

    public override bool Reverse()
    {
      Array.Reverse(m_cv);
      double a = m_knots[0], b = m_knots[m_knots.Length - 1];
      // This stub keeps the domain [a, b] by mapping each knot x to a + b - x. RhinoCommon's
      // Curve.Reverse instead changes the domain from [a, b] to [-b, -a].
      var k = m_knots.Select(x => a + b - x).Reverse().ToArray();
      m_knots = k;
      return true;
    }
    /// <summary>The piece between t0 and t1 (kept in their parameters): both are inserted as knots of full multiplicity and the control points between them are kept.</summary>
    public override Curve Trim(double t0, double t1)
    {
      var d = Domain;
      t0 = Math.Max(d.Min, t0); t1 = Math.Min(d.Max, t1);
      if (!(t1 > t0)) return null;
      int p = m_order - 1;
      // full knot vector with the two superfluous end knots, as in Evaluate
      var U = new List<double> { m_knots[0] }; U.AddRange(m_knots); U.Add(m_knots[m_knots.Length - 1]);
      var P = m_cv.ToList();
      foreach (double t in new[] { t0, t1 })
        while (U.Count(u => u == t) < p)
        {
          int k = U.FindLastIndex(u => u <= t);
          var Q = new List<Point4d>(P.Take(k - p + 1));
          for (int i = k - p + 1; i <= k; i++)
          {
            double a = (t - U[i]) / (U[i + p] - U[i]);
            Q.Add(new Point4d(a * P[i].X + (1 - a) * P[i - 1].X, a * P[i].Y + (1 - a) * P[i - 1].Y, a * P[i].Z + (1 - a) * P[i - 1].Z, a * P[i].W + (1 - a) * P[i - 1].W));
          }
          Q.AddRange(P.Skip(k));
          U.Insert(k + 1, t); P = Q;
        }
      int i0 = U.LastIndexOf(t0) - p, i1 = U.IndexOf(t1) - 1;
      var c = new NurbsCurve(3, true, m_order, i1 - i0 + 1);
      c.m_cv = P.GetRange(i0, i1 - i0 + 1).ToArray();
      c.m_knots = U.GetRange(i0 + 1, c.m_knots.Length).Select(u => Math.Max(t0, Math.Min(t1, u))).ToArray();
      return c;
    }
    public override bool IsPolyline() { return m_order == 2; }
    public override bool TryGetPolyline(out Polyline polyline)
    {
      polyline = null;
      if (m_order != 2) return false;
      polyline = new Polyline(m_cv.Select(p => new Point3d(p)));
      return true;
    }
    public override NurbsCurve ToNurbsCurve() { return new NurbsCurve(this); }
    internal override void ApplyTransform(Transform xform)
    {
      SourceEllipse = null;
      for (int i = 0; i < m_cv.Length; i++)
      {
        double w = m_cv[i].W;
        var p = xform * new Point3d(m_cv[i]);
        m_cv[i] = new Point4d(p.X * w, p.Y * w, p.Z * w, w);
      }
    }
    internal override IEnumerable<Point3d> DefiningPoints() { return m_cv.Select(p => new Point3d(p)); }
    /// <summary>The curve's own points (its samples), not its control points.</summary>
    internal override IEnumerable<Point3d> AccuratePoints() { return base.DefiningPoints(); }
    internal override GeometryBase DuplicateShallowCopy() { return new NurbsCurve(this); }

    public static NurbsCurve CreateFromPoints(IEnumerable<Point3d> points, int degree)
    {
      var pts = points.ToList();
      if (pts.Count < 2) return null;
      degree = Math.Max(1, Math.Min(degree, pts.Count - 1));
      var c = new NurbsCurve(degree, pts.Count);
      for (int i = 0; i < pts.Count; i++) c.m_cv[i] = new Point4d(pts[i]);
      return c;
    }
    /// <summary>
    /// The periodic argument is ignored in this stub, so the result is the clamped open curve from
    /// CreateFromPoints. RhinoCommon builds a closed periodic curve when periodic is true.
    /// </summary>
    public static NurbsCurve Create(bool periodic, int degree, IEnumerable<Point3d> points) { return CreateFromPoints(points, degree); }
    public static NurbsCurve CreateFromLine(Line line)
    {
      var c = CreateFromPoints(new[] { line.From, line.To }, 1);
      c.SetDomain(new Interval(0, line.Length));
      return c;
    }
    public static NurbsCurve CreateFromPolyline(IEnumerable<Point3d> polyline) { return CreateFromPoints(polyline, 1); }
    public static NurbsCurve CreateFromCircle(Circle circle) { return CreateFromArc(new Arc(circle, 2 * Math.PI)); }
    /// <summary>Rational quadratic arc, one span per quarter turn or less.</summary>
    public static NurbsCurve CreateFromArc(Arc arc)
    {
      double angle = arc.Angle;
      int spans = Math.Max(1, (int)Math.Ceiling(Math.Abs(angle) / (Math.PI / 2) - 1e-9));
      double step = angle / spans;
      double w = Math.Cos(step / 2);
      var c = new NurbsCurve(3, true, 3, 2 * spans + 1);
      var plane = arc.Plane; double r = arc.Radius;
      for (int s = 0; s <= spans; s++)
      {
        double a = arc.StartAngle + s * step;
        c.m_cv[2 * s] = new Point4d(plane.PointAt(r * Math.Cos(a), r * Math.Sin(a)));
        if (s < spans)
        {
          double m = a + step / 2; double rm = r / w;
          var p = plane.PointAt(rm * Math.Cos(m), rm * Math.Sin(m));
          c.m_cv[2 * s + 1] = new Point4d(p.X * w, p.Y * w, p.Z * w, w);
        }
      }
      var knots = new List<double> { 0, 0 };
      for (int s = 1; s < spans; s++) { knots.Add(s); knots.Add(s); }
      knots.Add(spans); knots.Add(spans);
      c.m_knots = knots.ToArray();
      c.SetDomain(new Interval(arc.StartAngle, arc.EndAngle));
      return c;
    }
  }
}
