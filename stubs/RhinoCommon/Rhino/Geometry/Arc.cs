// Stand-in for the host's circular arc value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Arc
  {
    Plane m_plane;
    double m_radius;
    Interval m_angle;
    public Arc(Circle circle, double angleRadians) : this(circle, new Interval(0, angleRadians)) { }
    public Arc(Circle circle, Interval angleIntervalRadians) { m_plane = circle.Plane; m_radius = circle.Radius; m_angle = angleIntervalRadians; }
    public Arc(Plane plane, double radius, double angleRadians) { m_plane = plane; m_radius = radius; m_angle = new Interval(0, angleRadians); }
    /// <summary>The arc leaving pointA along tangentA and ending at pointB; invalid when the three are in line.</summary>
    public Arc(Point3d pointA, Vector3d tangentA, Point3d pointB)
    {
      m_plane = Plane.Unset; m_radius = 0; m_angle = Interval.Unset;
      var d = pointB - pointA;
      var t = tangentA;
      if (!t.Unitize()) return;
      var n = Vector3d.CrossProduct(t, d);
      if (!n.Unitize()) return;
      var p = Vector3d.CrossProduct(n, t);
      p.Unitize();
      double r = d.SquareLength / (2.0 * (d * p));
      var center = pointA + p * r;
      m_radius = Math.Abs(r);
      m_plane = new Plane(center, pointA - center, t);
      m_plane.ClosestParameter(pointB, out double x, out double y);
      double a = Math.Atan2(y, x);
      if (a <= 0) a += 2.0 * Math.PI;
      m_angle = new Interval(0, a);
    }
    public Arc(Point3d startPoint, Point3d pointOnInterior, Point3d endPoint)
    {
      var c = new Circle(startPoint, pointOnInterior, endPoint);
      m_radius = c.Radius;
      var x = startPoint - c.Center;
      m_plane = new Plane(c.Center, x, Vector3d.CrossProduct(c.Plane.ZAxis, x));
      var circle = new Circle(m_plane, m_radius);
      circle.ClosestParameter(pointOnInterior, out double tm);
      circle.ClosestParameter(endPoint, out double te);
      if (tm > te)
      {
        m_plane = new Plane(c.Center, x, -Vector3d.CrossProduct(c.Plane.ZAxis, x));
        circle = new Circle(m_plane, m_radius);
        circle.ClosestParameter(endPoint, out te);
      }
      m_angle = new Interval(0, te);
    }
    public Plane Plane { get { return m_plane; } set { m_plane = value; } }
    public double Radius { get { return m_radius; } set { m_radius = value; } }
    public Point3d Center { get { return m_plane.Origin; } set { m_plane.Origin = value; } }
    public Interval AngleDomain { get { return m_angle; } set { m_angle = value; } }
    public double Angle { get { return m_angle.Length; } set { m_angle = new Interval(m_angle.T0, m_angle.T0 + value); } }
    public double AngleDegrees { get { return RhinoMath.ToDegrees(Angle); } set { Angle = RhinoMath.ToRadians(value); } }
    public double StartAngle { get { return m_angle.T0; } set { m_angle = new Interval(value, m_angle.T1); } }
    /// <summary>Keeps the part of the arc over the angle interval (radians); false when the interval is empty.</summary>
    public bool Trim(Interval domain) { if (domain.Length == 0 || !domain.IsValid) return false; m_angle = domain; return true; }
    public double StartAngleDegrees { get { return RhinoMath.ToDegrees(m_angle.T0); } set { StartAngle = RhinoMath.ToRadians(value); } }
    public double EndAngleDegrees { get { return RhinoMath.ToDegrees(m_angle.T1); } set { EndAngle = RhinoMath.ToRadians(value); } }
    public static Arc Unset => new Arc(Plane.Unset, RhinoMath.UnsetValue, RhinoMath.UnsetValue);
    /// <summary>The angle parameter of the arc point closest to the test point.</summary>
    public double ClosestParameter(Point3d testPoint)
    {
      m_plane.ClosestParameter(testPoint, out double x, out double y);
      double a = Math.Atan2(y, x);
      double lo = m_angle.Min, hi = m_angle.Max;
      while (a < lo) a += 2 * Math.PI;
      while (a > lo + 2 * Math.PI) a -= 2 * Math.PI;
      if (a <= hi) return a;
      return PointAt(lo).DistanceTo(testPoint) <= PointAt(hi).DistanceTo(testPoint) ? lo : hi;
    }
    public Point3d ClosestPoint(Point3d testPoint) { return PointAt(ClosestParameter(testPoint)); }
    public double EndAngle { get { return m_angle.T1; } set { m_angle = new Interval(m_angle.T0, value); } }
    public double Length => Math.Abs(Angle * m_radius);
    public bool IsValid => m_plane.IsValid && m_radius > 0 && m_angle.Length != 0;
    public bool IsCircle => Math.Abs(Math.Abs(Angle) - 2 * Math.PI) <= RhinoMath.ZeroTolerance;
    public Point3d StartPoint => PointAt(m_angle.T0);
    public Point3d MidPoint => PointAt(m_angle.Mid);
    public Point3d EndPoint => PointAt(m_angle.T1);
    public Point3d PointAt(double t) { return m_plane.PointAt(m_radius * Math.Cos(t), m_radius * Math.Sin(t)); }
    public Vector3d TangentAt(double t) { var v = -Math.Sin(t) * m_plane.XAxis + Math.Cos(t) * m_plane.YAxis; v.Unitize(); return v; }
    public bool Transform(Transform xform) { var c = new Circle(m_plane, m_radius); c.Transform(xform); m_plane = c.Plane; m_radius = c.Radius; return true; }
    /// <summary>
    /// The stub flips the plane (swapping its X and Y axes) and maps the domain [T0, T1] to [π/2 −
    /// T1, π/2 − T0], which traces the same points backwards; RhinoCommon keeps the X axis, negates
    /// Y and Z and gives [−T1, −T0], so plane and angles read back differently.
    /// </summary>
    public void Reverse() { m_plane.Flip(); m_angle = new Interval(0.5 * Math.PI - m_angle.T1, 0.5 * Math.PI - m_angle.T0); }
    public BoundingBox BoundingBox()
    {
      var bb = Geometry.BoundingBox.Empty;
      // The box is grown from 65 points taken evenly over the angle domain, so where an extreme of
      // the circle falls between two samples it can come out slightly smaller than the arc;
      // RhinoCommon gives the arc's tight box.
      for (int i = 0; i <= 64; i++) bb.Union(PointAt(m_angle.ParameterAt(i / 64.0)));
      return bb;
    }
    public NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromArc(this); }
  }
}
