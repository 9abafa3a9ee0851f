// Stand-in for the host's line curve.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public class LineCurve : Curve
  {
    Line m_line;
    public LineCurve() { }
    public LineCurve(Line line) { m_line = line; Domain = new Interval(0, line.Length); }
    public LineCurve(Point3d from, Point3d to) : this(new Line(from, to)) { }
    public LineCurve(Point2d from, Point2d to) : this(new Line(new Point3d(from.X, from.Y, 0), new Point3d(to.X, to.Y, 0))) { }
    public LineCurve(Line line, double t0, double t1) { m_line = line; Domain = new Interval(t0, t1); }
    public Line Line { get { return m_line; } set { m_line = value; } }
    public override bool IsValid => base.IsValid && m_line.IsValid;
    internal override Point3d Evaluate(double t) { return m_line.PointAt(Domain.NormalizedParameterAt(t)); }
    public override double GetLength() { return m_line.Length; }
    public override bool ClosestPoint(Point3d testPoint, out double t)
    {
      t = Domain.ParameterAt(Math.Max(0, Math.Min(1, m_line.ClosestParameter(testPoint))));
      return true;
    }
    public override bool IsLinear(double tolerance) { return true; }
    public override bool IsPolyline() { return true; }
    public override bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(new[] { m_line.From, m_line.To }); return true; }
    public override bool Reverse() { m_line.Flip(); Domain = new Interval(-Domain.T1, -Domain.T0); return true; }
    public override Curve Trim(double t0, double t1)
    {
      return new LineCurve(new Line(Evaluate(t0), Evaluate(t1)), t0, t1);
    }
    public override NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromLine(m_line); }
    internal override void ApplyTransform(Transform xform) { m_line.Transform(xform); }
    internal override System.Collections.Generic.IEnumerable<Point3d> DefiningPoints() { yield return m_line.From; yield return m_line.To; }
  }
}
