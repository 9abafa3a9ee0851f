// Stand-in for the host's polyline curve: parameter i at point i.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class PolylineCurve : Curve
  {
    Polyline m_points;
    public PolylineCurve() { m_points = new Polyline(); }
    /// <summary>The convex hull of the points in the world XY plane (monotone chain), counter-clockwise and closed;
    /// hullIndices gives the input index of each hull vertex. Null for fewer than three points not all in a line.</summary>
    public static PolylineCurve CreateConvexHull2d(Point2d[] points, out int[] hullIndices)
    {
      hullIndices = ConvexHull2dIndices(points, 0.0);
      if (hullIndices.Length == 0) return null;
      var hull = hullIndices;
      var pts = hull.Select(i => new Point3d(points[i].X, points[i].Y, 0)).ToList();
      pts.Add(pts[0]);
      return new PolylineCurve(pts);
    }
    /// <summary>The input indices of the counter-clockwise convex hull (monotone chain), dropping points within the
    /// tolerance of a hull side; empty for fewer than three points off one line.</summary>
    internal static int[] ConvexHull2dIndices(Point2d[] points, double tolerance)
    {
      if (points == null || points.Length < 3) return new int[0];
      var order = Enumerable.Range(0, points.Length).OrderBy(i => points[i].X).ThenBy(i => points[i].Y).ToList();
      double Cross(int o, int a, int b) { return (points[a].X - points[o].X) * (points[b].Y - points[o].Y) - (points[a].Y - points[o].Y) * (points[b].X - points[o].X); }
      var hull = new List<int>();
      for (int pass = 0; pass < 2; pass++)
      {
        int start = hull.Count;
        foreach (var i in order)
        {
          while (hull.Count >= start + 2 && Cross(hull[hull.Count - 2], hull[hull.Count - 1], i) <= tolerance * Math.Max(points[hull[hull.Count - 2]].DistanceTo(points[i]), RhinoMath.ZeroTolerance)) hull.RemoveAt(hull.Count - 1);
          hull.Add(i);
        }
        hull.RemoveAt(hull.Count - 1);
        order.Reverse();
      }
      return hull.Count < 3 ? new int[0] : hull.ToArray();
    }
    public PolylineCurve(IEnumerable<Point3d> points) { m_points = new Polyline(points); }
    public PolylineCurve(PolylineCurve other) { m_points = new Polyline(other.m_points); m_t = other.m_t == null ? null : new List<double>(other.m_t); }
    List<double> m_t; // parameter of each point; null: point i at parameter i
    /// <summary>The parameter interval; setting it rescales the points' parameters.</summary>
    public override Interval Domain
    {
      get { return m_t == null ? new Interval(0, Math.Max(0, m_points.Count - 1)) : new Interval(m_t[0], m_t[m_t.Count - 1]); }
      set
      {
        var old = Domain;
        if (!value.IsValid || old.Length == 0 || m_points.Count < 2) return;
        if (m_t == null) { m_t = new List<double>(); for (int i = 0; i < m_points.Count; i++) m_t.Add(i); }
        for (int i = 0; i < m_t.Count; i++) m_t[i] = value.ParameterAt(old.NormalizedParameterAt(m_t[i]));
      }
    }
    public double Parameter(int index) { return m_t == null ? index : m_t[index]; }
    /// <summary>Sets the parameter of a point; parameters must keep increasing.</summary>
    public bool SetParameter(int index, double parameter)
    {
      if (index < 0 || index >= m_points.Count) return false;
      if (m_t == null) { m_t = new List<double>(); for (int i = 0; i < m_points.Count; i++) m_t.Add(i); }
      if ((index > 0 && parameter <= m_t[index - 1]) || (index + 1 < m_t.Count && parameter >= m_t[index + 1])) return false;
      m_t[index] = parameter;
      return true;
    }
    /// <summary>The parameter turned into point-index space (point i at i).</summary>
    double IndexParameter(double t)
    {
      if (m_t == null) return t;
      int n = m_t.Count;
      if (t <= m_t[0]) return 0;
      for (int i = 0; i + 1 < n; i++)
        if (t <= m_t[i + 1]) { double len = m_t[i + 1] - m_t[i]; return i + (len == 0 ? 0 : (t - m_t[i]) / len); }
      return n - 1;
    }
    public int PointCount => m_points.Count;
    public Point3d Point(int index) { return m_points[index]; }
    public void SetPoint(int index, Point3d point) { m_points[index] = point; }
    public Polyline ToPolyline() { return new Polyline(m_points); }
    public override bool RemoveShortSegments(double tolerance)
    {
      int before = m_points.Count;
      for (int i = m_points.Count - 1; i > 0 && m_points.Count > 2; i--)
        if (m_points[i].DistanceTo(m_points[i - 1]) <= tolerance) m_points.RemoveAt(i == m_points.Count - 1 ? i - 1 : i);
      if (m_points.Count == before) return false;
      m_t = null;
      return true;
    }
    public override bool IsValid => base.IsValid && m_points.Count >= 2;
    public override int SpanCount => Math.Max(0, m_points.Count - 1);
    public override bool IsClosed => m_points.Count > 3 && m_points[0].DistanceTo(m_points[m_points.Count - 1]) <= RhinoMath.ZeroTolerance;
    internal override Point3d Evaluate(double t) { return m_points.PointAt(IndexParameter(t)); }
    internal override IEnumerable<double> BreakParameters()
    {
      for (int i = 1; i < m_points.Count - 1; i++) yield return m_t == null ? i : m_t[i];
    }
    public override double GetLength() { return m_points.Length; }
    public override bool IsPolyline() { return true; }
    public override bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(m_points); return true; }
    public override bool Reverse()
    {
      if (m_t != null) { double a = m_t[0], b = m_t[m_t.Count - 1]; m_t.Reverse(); for (int i = 0; i < m_t.Count; i++) m_t[i] = a + b - m_t[i]; }
      m_points.Reverse();
      return true;
    }
    /// <summary>
    /// Unlike RhinoCommon, whose Trim returns null on failure, this stub checks neither the order
    /// nor the bounds of the interval and always returns a curve; when t1 is at or before t0, the
    /// result is just the two evaluated end points.
    /// </summary>
    public override Curve Trim(double t0, double t1)
    {
      var pts = new List<Point3d> { Evaluate(t0) };
      double i0 = IndexParameter(t0), i1 = IndexParameter(t1);
      for (int i = (int)Math.Floor(i0) + 1; i < i1; i++) pts.Add(m_points[i]);
      pts.Add(Evaluate(t1));
      return new PolylineCurve(pts);
    }
    public override NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromPolyline(m_points); }
    internal override void ApplyTransform(Transform xform) { m_points.Transform(xform); }
    internal override IEnumerable<Point3d> DefiningPoints() { return m_points; }
    internal override GeometryBase DuplicateShallowCopy() { return new PolylineCurve(this); }
  }
}
