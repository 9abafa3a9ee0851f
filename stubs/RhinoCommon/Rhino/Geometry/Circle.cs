// Stand-in for the host's circle value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Circle
  {
    Plane m_plane;
    double m_radius;
    public Circle(double radius) : this(Plane.WorldXY, radius) { }
    public Circle(Plane plane, double radius) { m_plane = plane; m_radius = radius; }
    public Circle(Point3d center, double radius) { m_plane = Plane.WorldXY; m_plane.Origin = center; m_radius = radius; }
    public Circle(Plane plane, Point3d center, double radius) { m_plane = plane; m_plane.Origin = center; m_radius = radius; }
    public Circle(Point3d point1, Point3d point2, Point3d point3)
    {
      var a = point1; var ab = point2 - a; var ac = point3 - a;
      var n = Vector3d.CrossProduct(ab, ac);
      double d = 2 * (n * n);
      if (d == 0) { m_plane = Plane.Unset; m_radius = 0; return; }
      var c = a + (Vector3d.CrossProduct(n, ab) * (ac * ac) + Vector3d.CrossProduct(ac, n) * (ab * ab)) / d;
      m_plane = new Plane(c, point1 - c, Vector3d.CrossProduct(n, point1 - c));
      m_radius = c.DistanceTo(point1);
    }
    public static Circle Unset => new Circle(Plane.Unset, RhinoMath.UnsetValue);

    public Plane Plane { get { return m_plane; } set { m_plane = value; } }
    public double Radius { get { return m_radius; } set { m_radius = value; } }
    public double Diameter { get { return 2 * m_radius; } set { m_radius = 0.5 * value; } }
    public Point3d Center { get { return m_plane.Origin; } set { m_plane.Origin = value; } }
    public Vector3d Normal => m_plane.ZAxis;
    public double Circumference => 2 * Math.PI * m_radius;
    public bool IsValid => m_plane.IsValid && m_radius > 0 && RhinoMath.IsValidDouble(m_radius);
    public BoundingBox BoundingBox
    {
      get
      {
        var bb = BoundingBox.Empty;
        for (int i = 0; i < 64; i++) bb.Union(PointAt(2 * Math.PI * i / 64));
        return bb;
      }
    }
    public Point3d PointAt(double t) { return m_plane.PointAt(m_radius * Math.Cos(t), m_radius * Math.Sin(t)); }
    public Vector3d TangentAt(double t) { var v = -Math.Sin(t) * m_plane.XAxis + Math.Cos(t) * m_plane.YAxis; v.Unitize(); return v; }
    public bool ClosestParameter(Point3d testPoint, out double t)
    {
      m_plane.ClosestParameter(testPoint, out double u, out double v);
      t = Math.Atan2(v, u);
      if (t < 0) t += 2 * Math.PI;
      return true;
    }
    public Point3d ClosestPoint(Point3d testPoint) { ClosestParameter(testPoint, out double t); return PointAt(t); }
    public bool Transform(Transform xform) { var p = m_plane; p.Transform(xform); var r = (xform * PointAt(0)).DistanceTo(p.Origin); m_plane = p; m_radius = r; return true; }
    public bool Translate(Vector3d delta) { m_plane.Origin += delta; return true; }
    public NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromCircle(this); }
  }
}
