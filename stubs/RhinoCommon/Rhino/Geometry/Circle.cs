// Stand-in for the host's circle value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  /// <summary>
  /// Keeps a circle as a plane and a radius: the plane's origin is the center and its X and Y axes
  /// set the angle parameter, so PointAt, TangentAt and ClosestParameter all work in plane
  /// coordinates, while Center, Translate and Transform move that plane. The constructors work out
  /// center and plane from three points, or from a start point, tangent and second point, and give
  /// an unset plane with zero radius when those points leave no single circle.
  /// TrySmallestEnclosingCircle builds a world XY circle by growing it point by point.
  /// </summary>
  [Serializable]
  public struct Circle
  {
    Plane m_plane;
    double m_radius;
    public Circle(double radius) : this(Plane.WorldXY, radius) { }
    /// <summary>The circle the arc lies on.</summary>
    public Circle(Arc arc) { m_plane = arc.Plane; m_radius = arc.Radius; }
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
    /// <summary>The circle that starts at the point with the tangent there and passes through the second point.</summary>
    public Circle(Point3d startPoint, Vector3d tangentAtP, Point3d pointOnCircle)
    {
      var d = pointOnCircle - startPoint;
      var t = tangentAtP; t.Unitize();
      var toward = d - (d * t) * t;
      if (!toward.Unitize()) { m_plane = Plane.Unset; m_radius = 0; return; }
      double r = (d * d) / (2 * (toward * d));
      var c = startPoint + toward * r;
      m_plane = new Plane(c, startPoint - c, t);
      m_radius = r;
    }
    public static Circle Unset => new Circle(Plane.Unset, RhinoMath.UnsetValue);
    /// <summary>The smallest circle in the world XY plane holding all the points (incremental construction), and the
    /// indices of the points on it (within the tolerance).</summary>
    public static bool TrySmallestEnclosingCircle(System.Collections.Generic.IEnumerable<Point2d> points, double tolerance, out Circle circle, out int[] indicesOnCircle)
    {
      circle = Unset; indicesOnCircle = new int[0];
      var p = System.Linq.Enumerable.ToList(points ?? new Point2d[0]);
      if (p.Count == 0) return false;
      double cx = p[0].X, cy = p[0].Y, r = 0;
      bool Outside(Point2d q) { return System.Math.Sqrt((q.X - cx) * (q.X - cx) + (q.Y - cy) * (q.Y - cy)) > r + tolerance; }
      void Two(Point2d a, Point2d b) { cx = (a.X + b.X) / 2; cy = (a.Y + b.Y) / 2; r = a.DistanceTo(b) / 2; }
      bool Three(Point2d a, Point2d b, Point2d c)
      {
        double d = 2 * (a.X * (b.Y - c.Y) + b.X * (c.Y - a.Y) + c.X * (a.Y - b.Y));
        if (System.Math.Abs(d) < 1e-300) return false;
        double a2 = a.X * a.X + a.Y * a.Y, b2 = b.X * b.X + b.Y * b.Y, c2 = c.X * c.X + c.Y * c.Y;
        cx = (a2 * (b.Y - c.Y) + b2 * (c.Y - a.Y) + c2 * (a.Y - b.Y)) / d;
        cy = (a2 * (c.X - b.X) + b2 * (a.X - c.X) + c2 * (b.X - a.X)) / d;
        r = System.Math.Sqrt((a.X - cx) * (a.X - cx) + (a.Y - cy) * (a.Y - cy));
        return true;
      }
      for (int i = 1; i < p.Count; i++)
      {
        if (!Outside(p[i])) continue;
        cx = p[i].X; cy = p[i].Y; r = 0;
        for (int j = 0; j < i; j++)
        {
          if (!Outside(p[j])) continue;
          Two(p[i], p[j]);
          for (int k = 0; k < j; k++)
          {
            if (!Outside(p[k])) continue;
            if (!Three(p[i], p[j], p[k]))
            {
              // In a line: the circle on the two points furthest apart.
              var pairs = new[] { (p[i], p[j]), (p[i], p[k]), (p[j], p[k]) };
              var far = System.Linq.Enumerable.First(System.Linq.Enumerable.OrderByDescending(pairs, x => x.Item1.DistanceTo(x.Item2)));
              Two(far.Item1, far.Item2);
            }
          }
        }
      }
      var on = new System.Collections.Generic.List<int>();
      for (int i = 0; i < p.Count; i++)
        if (System.Math.Abs(System.Math.Sqrt((p[i].X - cx) * (p[i].X - cx) + (p[i].Y - cy) * (p[i].Y - cy)) - r) <= tolerance) on.Add(i);
      circle = new Circle(new Point3d(cx, cy, 0), r);
      indicesOnCircle = on.ToArray();
      return true;
    }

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
