// Stand-in for the host's NURBS surface: a grid of weighted control points with knot vectors, evaluated
// by de Boor's algorithm in each direction.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class NurbsSurface : Surface
  {
    internal int m_order_u, m_order_v;
    internal Point4d[,] m_cv;        // weighted (x*w, y*w, z*w, w)
    internal double[] m_knots_u, m_knots_v; // order + count - 2 knots each
    public Collections.NurbsSurfaceKnotList KnotsU => new Collections.NurbsSurfaceKnotList(this, 0);
    public Collections.NurbsSurfaceKnotList KnotsV => new Collections.NurbsSurfaceKnotList(this, 1);

    NurbsSurface() { }
    /// <summary>
    /// The ruled surface between two curves of the same structure (order, control point count and
    /// relative knot spacing, as two lines have): u follows the curves, v runs straight from A (0)
    /// to B (1). Other pairs are not modelled: null.
    /// </summary>
    public static NurbsSurface CreateRuledSurface(Curve curveA, Curve curveB)
    {
      NurbsCurve a = curveA?.ToNurbsCurve(), b = curveB?.ToNurbsCurve();
      if (a == null || b == null || a.m_order != b.m_order || a.m_cv.Length != b.m_cv.Length) return null;
      Interval da = a.Domain, db = b.Domain;
      for (int i = 0; i < a.m_knots.Length; i++)
        if (Math.Abs(da.NormalizedParameterAt(a.m_knots[i]) - db.NormalizedParameterAt(b.m_knots[i])) > 1e-12) return null;
      var s = new NurbsSurface { m_order_u = a.m_order, m_order_v = 2, m_cv = new Point4d[a.m_cv.Length, 2] };
      s.m_knots_u = (double[])a.m_knots.Clone();
      s.m_knots_v = new double[] { 0, 1 };
      for (int i = 0; i < a.m_cv.Length; i++) { s.m_cv[i, 0] = a.m_cv[i]; s.m_cv[i, 1] = b.m_cv[i]; }
      return s;
    }
    public static NurbsSurface Create(int dimension, bool isRational, int order0, int order1, int controlPointCount0, int controlPointCount1)
    {
      if (order0 < 2 || order1 < 2 || controlPointCount0 < order0 || controlPointCount1 < order1) return null;
      // The dimension and isRational arguments are ignored in this stub: all weights start at 1,
      // and IsRational only looks at the weights. RhinoCommon instead returns a rational surface
      // when isRational is true.
      var s = new NurbsSurface { m_order_u = order0, m_order_v = order1, m_cv = new Point4d[controlPointCount0, controlPointCount1] };
      s.m_knots_u = UniformClamped(order0, controlPointCount0);
      s.m_knots_v = UniformClamped(order1, controlPointCount1);
      for (int i = 0; i < controlPointCount0; i++) for (int j = 0; j < controlPointCount1; j++) s.m_cv[i, j] = new Point4d(0, 0, 0, 1);
      return s;
    }
    /// <summary>A surface on a grid of control points given with v varying fastest, with clamped uniform knots.</summary>
    public static NurbsSurface CreateFromPoints(IEnumerable<Point3d> points, int uCount, int vCount, int uDegree, int vDegree)
    {
      var list = new List<Point3d>(points);
      if (list.Count != uCount * vCount) return null;
      var s = Create(3, false, uDegree + 1, vDegree + 1, uCount, vCount);
      if (s == null) return null;
      for (int i = 0; i < uCount; i++) for (int j = 0; j < vCount; j++) s.SetControlPoint(i, j, list[i * vCount + j], 1.0);
      return s;
    }
    static double[] UniformClamped(int order, int count)
    {
      var k = new double[order + count - 2];
      int spans = count - order + 1;
      for (int i = 0; i < k.Length; i++) k[i] = Math.Max(0, Math.Min(spans, i - (order - 2)));
      return k;
    }

    public int OrderU => m_order_u;
    public int OrderV => m_order_v;
    public int DegreeU => m_order_u - 1;
    public int DegreeV => m_order_v - 1;
    public Collections.NurbsSurfacePointList Points => new Collections.NurbsSurfacePointList(this);
    public int Degree(int direction) { return direction == 0 ? DegreeU : DegreeV; }
    public int PointCountU => m_cv.GetLength(0);
    /// <summary>The distinct knot values inside the domain, less one.</summary>
    public override int SpanCount(int direction)
    {
      var d = Domain(direction);
      var knots = direction == 0 ? KnotsU : KnotsV;
      var values = new List<double>();
      foreach (double k in knots) if (k >= d.Min && k <= d.Max && (values.Count == 0 || k > values[values.Count - 1])) values.Add(k);
      return Math.Max(1, values.Count - 1);
    }
    public int PointCountV => m_cv.GetLength(1);
    public bool IsRational { get { foreach (var p in m_cv) if (p.W != 1.0) return true; return false; } }
    public Point3d GetControlPoint(int u, int v) { var p = m_cv[u, v]; return new Point3d(p.X / p.W, p.Y / p.W, p.Z / p.W); }
    public bool SetControlPoint(int u, int v, Point3d point, double weight) { m_cv[u, v] = new Point4d(point.X * weight, point.Y * weight, point.Z * weight, weight); return true; }
    public double GetWeight(int u, int v) { return m_cv[u, v].W; }

    public override Interval Domain(int direction)
    {
      var k = direction == 0 ? m_knots_u : m_knots_v;
      int order = direction == 0 ? m_order_u : m_order_v;
      return new Interval(k[order - 2], k[k.Length - order + 1]);
    }
    public override bool SetDomain(int direction, Interval domain)
    {
      if (!domain.IsIncreasing) return false;
      var old = Domain(direction);
      var k = direction == 0 ? m_knots_u : m_knots_v;
      for (int i = 0; i < k.Length; i++) k[i] = domain.ParameterAt(old.NormalizedParameterAt(k[i]));
      return true;
    }

    static Point4d DeBoor(IList<Point4d> cv, double[] knots, int order, double t)
    {
      int p = order - 1, n = cv.Count;
      var U = new double[n + p + 1];
      U[0] = knots[0];
      Array.Copy(knots, 0, U, 1, knots.Length);
      U[U.Length - 1] = knots[knots.Length - 1];
      int k = p;
      while (k < n - 1 && t >= U[k + 1]) k++;
      var d = new Point4d[p + 1];
      for (int j = 0; j <= p; j++) d[j] = cv[j + k - p];
      for (int r = 1; r <= p; r++)
        for (int j = p; j >= r; j--)
        {
          double den = U[j + 1 + k - r] - U[j + k - p];
          double a = den == 0 ? 0 : (t - U[j + k - p]) / den;
          d[j] = new Point4d((1 - a) * d[j - 1].X + a * d[j].X, (1 - a) * d[j - 1].Y + a * d[j].Y, (1 - a) * d[j - 1].Z + a * d[j].Z, (1 - a) * d[j - 1].W + a * d[j].W);
        }
      return d[p];
    }
    /// <summary>The distinct knot values inside the domain, from its start to its end.</summary>
    public override double[] GetSpanVector(int direction)
    {
      var d = Domain(direction);
      var values = new List<double> { d.T0 };
      foreach (double k in direction == 0 ? m_knots_u : m_knots_v) if (k > values[values.Count - 1] && k <= d.T1) values.Add(k);
      return values.ToArray();
    }
    public bool IncreaseDegreeU(int desiredDegree) { return IncreaseDegree(0, desiredDegree); }
    public bool IncreaseDegreeV(int desiredDegree) { return IncreaseDegree(1, desiredDegree); }
    /// <summary>
    /// Raises the degree in the direction: each interior knot gains as many copies as the degree rises,
    /// so the surface keeps its shape; the new control points come from interpolating it at the new
    /// Greville points (in homogeneous form, so weights carry over).
    /// </summary>
    bool IncreaseDegree(int direction, int desiredDegree)
    {
      int degree = Degree(direction);
      if (desiredDegree < degree) return false;
      if (desiredDegree == degree) return true;
      int rise = desiredDegree - degree;
      var knots = direction == 0 ? m_knots_u : m_knots_v;
      int order = degree + 1;
      var interior = new List<double>();
      var d = Domain(direction);
      foreach (double k in knots) if (k > d.T0 && k < d.T1) interior.Add(k);
      foreach (double k in BSplineFit.InteriorValues(knots, order).ToList()) for (int i = 0; i < rise; i++) interior.Add(k);
      var newKnots = BSplineFit.ClampedKnots(desiredDegree + 1, d, interior);
      var copy = (NurbsSurface)Duplicate();
      var fitted = direction == 0
        ? BSplineFit.FitSurface((u, v) => copy.EvaluateHomogeneous(u, v), desiredDegree + 1, newKnots, m_order_v, m_knots_v)
        : BSplineFit.FitSurface((u, v) => copy.EvaluateHomogeneous(u, v), m_order_u, m_knots_u, desiredDegree + 1, newKnots);
      m_order_u = fitted.m_order_u; m_order_v = fitted.m_order_v;
      m_knots_u = fitted.m_knots_u; m_knots_v = fitted.m_knots_v; m_cv = fitted.m_cv;
      return true;
    }
    /// <summary>The weighted point (x*w, y*w, z*w, w) at (u, v).</summary>
    internal Point4d EvaluateHomogeneous(double u, double v)
    {
      var du = Domain(0); var dv = Domain(1);
      u = Math.Max(du.Min, Math.Min(du.Max, u)); v = Math.Max(dv.Min, Math.Min(dv.Max, v));
      int nu = PointCountU, nv = PointCountV;
      var column = new Point4d[nu];
      var row = new Point4d[nv];
      for (int i = 0; i < nu; i++)
      {
        for (int j = 0; j < nv; j++) row[j] = m_cv[i, j];
        column[i] = DeBoor(row, m_knots_v, m_order_v, v);
      }
      return DeBoor(column, m_knots_u, m_order_u, u);
    }
    internal override Point3d Evaluate(double u, double v)
    {
      var du = Domain(0); var dv = Domain(1);
      u = Math.Max(du.Min, Math.Min(du.Max, u)); v = Math.Max(dv.Min, Math.Min(dv.Max, v));
      int nu = PointCountU, nv = PointCountV;
      var column = new Point4d[nu];
      var row = new Point4d[nv];
      for (int i = 0; i < nu; i++)
      {
        for (int j = 0; j < nv; j++) row[j] = m_cv[i, j];
        column[i] = DeBoor(row, m_knots_v, m_order_v, v);
      }
      var p = DeBoor(column, m_knots_u, m_order_u, u);
      return new Point3d(p.X / p.W, p.Y / p.W, p.Z / p.W);
    }
    internal override void ApplyTransform(Transform xform)
    {
      for (int i = 0; i < PointCountU; i++)
        for (int j = 0; j < PointCountV; j++)
        {
          var p = m_cv[i, j];
          double w = p.W;
          var q = xform * new Point3d(p.X / w, p.Y / w, p.Z / w);
          m_cv[i, j] = new Point4d(q.X * w, q.Y * w, q.Z * w, w);
        }
    }
    internal override IEnumerable<Point3d> DefiningPoints()
    {
      // the surface lies in the hull of its control points
      for (int i = 0; i < PointCountU; i++) for (int j = 0; j < PointCountV; j++) yield return GetControlPoint(i, j);
    }
    internal override GeometryBase DuplicateShallowCopy()
    {
      var s = (NurbsSurface)base.DuplicateShallowCopy();
      s.m_cv = (Point4d[,])m_cv.Clone(); s.m_knots_u = (double[])m_knots_u.Clone(); s.m_knots_v = (double[])m_knots_v.Clone();
      return s;
    }

    /// <summary>The rational sphere: u is longitude (0 to 2 pi), v latitude (-pi/2 to pi/2).</summary>
    public override NurbsSurface ToNurbsSurface() { return (NurbsSurface)Duplicate(); }
    /// <summary>A one-face brep that keeps the surface, its face running round the surface's sides (RevSurface.SidesBrep).</summary>
    public override Brep ToBrep() { return RevSurface.SidesBrep(this, 64); }

    public static NurbsSurface CreateFromSphere(Sphere sphere)
    {
      if (!sphere.IsValid) return null;
      var s = Create(3, true, 3, 3, 9, 5);
      double h = Math.Sqrt(0.5), r = sphere.Radius;
      double[] cu = { 1, 1, 0, -1, -1, -1, 0, 1, 1 }, su = { 0, 1, 1, 1, 0, -1, -1, -1, 0 }, wu = { 1, h, 1, h, 1, h, 1, h, 1 };
      double[] cv = { 1, 1, 1, 1, 1 }, zv = { -1, -1, 0, 1, 1 }, rv = { 0, 1, 1, 1, 0 }, wv = { 1, h, 1, h, 1 };
      var pl = sphere.EquatorialPlane;
      for (int i = 0; i < 9; i++)
        for (int j = 0; j < 5; j++)
        {
          var p = pl.PointAt(r * rv[j] * cu[i], r * rv[j] * su[i], r * zv[j]);
          s.SetControlPoint(i, j, p, wu[i] * wv[j]);
        }
      s.m_knots_u = new[] { 0, 0, 0.5 * Math.PI, 0.5 * Math.PI, Math.PI, Math.PI, 1.5 * Math.PI, 1.5 * Math.PI, 2 * Math.PI, 2 * Math.PI };
      s.m_knots_v = new[] { -0.5 * Math.PI, -0.5 * Math.PI, 0, 0, 0.5 * Math.PI, 0.5 * Math.PI };
      return s;
    }
  }
}
