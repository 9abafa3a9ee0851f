// Stand-in for the host's polyline curve: parameter i at point i.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class PolylineCurve : Curve
  {
    Polyline m_points;
    public PolylineCurve() { m_points = new Polyline(); }
    public PolylineCurve(IEnumerable<Point3d> points) { m_points = new Polyline(points); }
    public PolylineCurve(PolylineCurve other) { m_points = new Polyline(other.m_points); }
    public override Interval Domain { get { return new Interval(0, Math.Max(0, m_points.Count - 1)); } set { } }
    public int PointCount => m_points.Count;
    public Point3d Point(int index) { return m_points[index]; }
    public void SetPoint(int index, Point3d point) { m_points[index] = point; }
    public Polyline ToPolyline() { return new Polyline(m_points); }
    public override bool IsValid => base.IsValid && m_points.Count >= 2;
    public override int SpanCount => Math.Max(0, m_points.Count - 1);
    public override bool IsClosed => m_points.Count > 3 && m_points[0].DistanceTo(m_points[m_points.Count - 1]) <= RhinoMath.ZeroTolerance;
    internal override Point3d Evaluate(double t) { return m_points.PointAt(t); }
    public override double GetLength() { return m_points.Length; }
    public override bool IsPolyline() { return true; }
    public override bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(m_points); return true; }
    public override bool Reverse() { m_points.Reverse(); return true; }
    public override Curve Trim(double t0, double t1)
    {
      var pts = new List<Point3d> { Evaluate(t0) };
      for (int i = (int)Math.Floor(t0) + 1; i < t1; i++) pts.Add(m_points[i]);
      pts.Add(Evaluate(t1));
      return new PolylineCurve(pts);
    }
    public override NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromPolyline(m_points); }
    internal override void ApplyTransform(Transform xform) { m_points.Transform(xform); }
    internal override IEnumerable<Point3d> DefiningPoints() { return m_points; }
    internal override GeometryBase DuplicateShallowCopy() { return new PolylineCurve(this); }
  }
}
