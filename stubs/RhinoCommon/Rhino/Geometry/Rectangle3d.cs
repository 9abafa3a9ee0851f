// Stand-in for the host's planar rectangle: a plane with two intervals, real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Rectangle3d : IEquatable<Rectangle3d>, Rhino.IEpsilonComparable<Rectangle3d>
  {
    Plane m_plane;
    Interval m_x, m_y;

    public Rectangle3d(Plane plane, double width, double height) : this(plane, new Interval(0, width), new Interval(0, height)) { }
    public Rectangle3d(Plane plane, Interval width, Interval height) { m_plane = plane; m_x = width; m_y = height; }
    public Rectangle3d(Plane plane, Point3d cornerA, Point3d cornerB)
    {
      m_plane = plane;
      plane.ClosestParameter(cornerA, out double ax, out double ay);
      plane.ClosestParameter(cornerB, out double bx, out double by);
      m_x = new Interval(ax, bx);
      m_y = new Interval(ay, by);
    }

    public static Rectangle3d Unset => new Rectangle3d(Plane.Unset, Interval.Unset, Interval.Unset);

    public Plane Plane { get { return m_plane; } set { m_plane = value; } }
    public Interval X { get { return m_x; } set { m_x = value; } }
    public Interval Y { get { return m_y; } set { m_y = value; } }
    /// <summary>
    /// RhinoCommon gives a signed Width and Height, negative when the interval decreases; this stub
    /// returns their absolute values, so neither is ever negative here.
    /// </summary>
    public double Width => Math.Abs(m_x.Length);
    public double Height => Math.Abs(m_y.Length);
    public double Area => Width * Height;
    public double Circumference => 2 * (Width + Height);
    public bool IsValid => m_plane.IsValid && m_x.IsValid && m_y.IsValid;
    public Point3d Center => m_plane.PointAt(m_x.Mid, m_y.Mid);
    public BoundingBox BoundingBox => new BoundingBox(new[] { Corner(0), Corner(1), Corner(2), Corner(3) });

    /// <summary>Corners counter-clockwise from (x.T0, y.T0).</summary>
    public Point3d Corner(int index)
    {
      switch (index)
      {
        case 0: return m_plane.PointAt(m_x.T0, m_y.T0);
        case 1: return m_plane.PointAt(m_x.T1, m_y.T0);
        case 2: return m_plane.PointAt(m_x.T1, m_y.T1);
        case 3: return m_plane.PointAt(m_x.T0, m_y.T1);
        default: return Point3d.Unset;
      }
    }
    public Point3d PointAt(double x, double y) { return m_plane.PointAt(m_x.ParameterAt(x), m_y.ParameterAt(y)); }
    /// <summary>The point on the edge loop at t, where each edge spans one unit of t.</summary>
    public Point3d PointAt(double t)
    {
      t = t % 4.0; if (t < 0) t += 4.0;
      int i = Math.Min(3, (int)Math.Floor(t));
      var a = Corner(i); var b = Corner((i + 1) % 4);
      double f = t - i;
      return new Point3d(a.X + (b.X - a.X) * f, a.Y + (b.Y - a.Y) * f, a.Z + (b.Z - a.Z) * f);
    }
    public Point3d ClosestPoint(Point3d point) { return ClosestPoint(point, true); }
    public Point3d ClosestPoint(Point3d point, bool includeInterior)
    {
      m_plane.ClosestParameter(point, out double s, out double t);
      double x = Math.Max(m_x.Min, Math.Min(m_x.Max, s)), y = Math.Max(m_y.Min, Math.Min(m_y.Max, t));
      if (!includeInterior && x > m_x.Min && x < m_x.Max && y > m_y.Min && y < m_y.Max)
      {
        double dx0 = x - m_x.Min, dx1 = m_x.Max - x, dy0 = y - m_y.Min, dy1 = m_y.Max - y;
        double m = Math.Min(Math.Min(dx0, dx1), Math.Min(dy0, dy1));
        if (m == dx0) x = m_x.Min; else if (m == dx1) x = m_x.Max; else if (m == dy0) y = m_y.Min; else y = m_y.Max;
      }
      return m_plane.PointAt(x, y);
    }
    public PointContainment Contains(Point3d pt)
    {
      m_plane.ClosestParameter(pt, out double s, out double t);
      return Contains(s, t);
    }
    public PointContainment Contains(double x, double y)
    {
      double tol = RhinoMath.SqrtEpsilon;
      if (x < m_x.Min - tol || x > m_x.Max + tol || y < m_y.Min - tol || y > m_y.Max + tol) return PointContainment.Outside;
      if (Math.Abs(x - m_x.Min) <= tol || Math.Abs(x - m_x.Max) <= tol || Math.Abs(y - m_y.Min) <= tol || Math.Abs(y - m_y.Max) <= tol) return PointContainment.Coincident;
      return PointContainment.Inside;
    }
    public void MakeIncreasing() { m_x.MakeIncreasing(); m_y.MakeIncreasing(); }
    public void RecenterPlane(int index) { RecenterPlane(Corner(index)); }
    public void RecenterPlane(Point3d origin)
    {
      m_plane.ClosestParameter(origin, out double s, out double t);
      m_plane.Origin = m_plane.PointAt(s, t);
      m_x = new Interval(m_x.T0 - s, m_x.T1 - s);
      m_y = new Interval(m_y.T0 - t, m_y.T1 - t);
    }
    public bool Transform(Transform xform)
    {
      var c0 = xform * Corner(0); var c1 = xform * Corner(1); var c3 = xform * Corner(3);
      var xa = c1 - c0; var ya = c3 - c0;
      double w = xa.Length, h = ya.Length;
      if (w <= 0 || h <= 0) return false;
      m_plane = new Plane(c0, xa, ya);
      m_x = new Interval(0, w);
      m_y = new Interval(0, h);
      return true;
    }
    public Polyline ToPolyline() { return new Polyline(new[] { Corner(0), Corner(1), Corner(2), Corner(3), Corner(0) }); }
    public NurbsCurve ToNurbsCurve() { return ToPolyline().ToNurbsCurve(); }

    /// <summary>A rectangle from a closed four-sided polyline with right angles; Unset otherwise.</summary>
    public static Rectangle3d CreateFromPolyline(System.Collections.Generic.IEnumerable<Point3d> polyline) { return CreateFromPolyline(polyline, out _, out _); }
    public static Rectangle3d CreateFromPolyline(System.Collections.Generic.IEnumerable<Point3d> polyline, out double deviation, out double angleDeviation)
    {
      deviation = 0; angleDeviation = 0;
      var pts = new System.Collections.Generic.List<Point3d>(polyline);
      if (pts.Count == 5 && pts[0].DistanceTo(pts[4]) <= RhinoMath.ZeroTolerance) pts.RemoveAt(4);
      if (pts.Count != 4) return Unset;
      var xa = pts[1] - pts[0]; var ya = pts[3] - pts[0];
      if (xa.Length <= 0 || ya.Length <= 0) return Unset;
      var plane = new Plane(pts[0], xa, ya);
      for (int i = 0; i < 4; i++)
      {
        var e0 = pts[(i + 1) % 4] - pts[i]; var e1 = pts[(i + 3) % 4] - pts[i];
        e0.Unitize(); e1.Unitize();
        angleDeviation = Math.Max(angleDeviation, Math.Abs(Math.PI / 2 - Math.Acos(Math.Max(-1, Math.Min(1, e0 * e1)))));
        deviation = Math.Max(deviation, Math.Abs(plane.DistanceTo(pts[i])));
      }
      var rect = new Rectangle3d(plane, new Interval(0, xa.Length), new Interval(0, ya.Length));
      deviation = Math.Max(deviation, rect.Corner(2).DistanceTo(pts[2]));
      return rect;
    }

    public bool Equals(Rectangle3d other) { return m_plane == other.m_plane && m_x == other.m_x && m_y == other.m_y; }
    public override bool Equals(object obj) { return obj is Rectangle3d r && Equals(r); }
    public override int GetHashCode() { return m_plane.GetHashCode() ^ m_x.GetHashCode() ^ (m_y.GetHashCode() << 1); }
    public bool EpsilonEquals(Rectangle3d other, double epsilon)
    {
      return m_plane.EpsilonEquals(other.m_plane, epsilon) && m_x.EpsilonEquals(other.m_x, epsilon) && m_y.EpsilonEquals(other.m_y, epsilon);
    }
  }
}
