// Stand-in for the host's sphere: an equatorial plane and a radius, real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Sphere
  {
    Plane m_plane;
    double m_radius;

    public Sphere(Point3d center, double radius) { m_plane = Plane.WorldXY; m_plane.Origin = center; m_radius = radius; }
    public Sphere(Plane equatorialPlane, double radius) { m_plane = equatorialPlane; m_radius = radius; }

    public static Sphere Unset => new Sphere(Plane.Unset, RhinoMath.UnsetValue);
    /// <summary>The least-squares sphere through the points (x² + y² + z² + Dx + Ey + Fz + G = 0); Unset when they are fewer than four, coplanar or coincident.</summary>
    public static Sphere FitSphereToPoints(System.Collections.Generic.IEnumerable<Point3d> points)
    {
      var a = new double[4, 5];
      int n = 0;
      foreach (var p in points)
      {
        double[] row = { p.X, p.Y, p.Z, 1.0, -(p.X * p.X + p.Y * p.Y + p.Z * p.Z) };
        for (int i = 0; i < 4; i++) for (int j = 0; j < 5; j++) a[i, j] += row[i] * row[j];
        n++;
      }
      if (n < 4) return Unset;
      for (int c = 0; c < 4; c++)
      {
        int pivot = c;
        for (int r = c + 1; r < 4; r++) if (System.Math.Abs(a[r, c]) > System.Math.Abs(a[pivot, c])) pivot = r;
        if (System.Math.Abs(a[pivot, c]) < 1e-12) return Unset;
        for (int j = 0; j < 5; j++) { double t = a[c, j]; a[c, j] = a[pivot, j]; a[pivot, j] = t; }
        for (int r = 0; r < 4; r++)
        {
          if (r == c) continue;
          double f = a[r, c] / a[c, c];
          for (int j = c; j < 5; j++) a[r, j] -= f * a[c, j];
        }
      }
      double d = a[0, 4] / a[0, 0], e = a[1, 4] / a[1, 1], fz = a[2, 4] / a[2, 2], g = a[3, 4] / a[3, 3];
      var center = new Point3d(-0.5 * d, -0.5 * e, -0.5 * fz);
      double r2 = center.X * center.X + center.Y * center.Y + center.Z * center.Z - g;
      if (!(r2 > 0)) return Unset;
      return new Sphere(center, System.Math.Sqrt(r2));
    }

    public bool IsValid => m_plane.IsValid && RhinoMath.IsValidDouble(m_radius) && m_radius > 0;
    public Plane EquatorialPlane { get { return m_plane; } set { m_plane = value; } }
    public Point3d Center { get { return m_plane.Origin; } set { m_plane.Origin = value; } }
    public double Radius { get { return m_radius; } set { m_radius = value; } }
    public double Diameter { get { return 2 * m_radius; } set { m_radius = 0.5 * value; } }
    public Point3d NorthPole => m_plane.Origin + m_plane.ZAxis * m_radius;
    public Point3d SouthPole => m_plane.Origin - m_plane.ZAxis * m_radius;
    public BoundingBox BoundingBox
    {
      get { var c = Center; var r = Math.Abs(m_radius); return new BoundingBox(c.X - r, c.Y - r, c.Z - r, c.X + r, c.Y + r, c.Z + r); }
    }

    /// <summary>The point at longitude and latitude (radians).</summary>
    public Point3d PointAt(double longitudeRadians, double latitudeRadians)
    {
      return m_plane.Origin + NormalAt(longitudeRadians, latitudeRadians) * m_radius;
    }
    public Vector3d NormalAt(double longitudeRadians, double latitudeRadians)
    {
      double cl = Math.Cos(latitudeRadians);
      return m_plane.XAxis * (cl * Math.Cos(longitudeRadians)) + m_plane.YAxis * (cl * Math.Sin(longitudeRadians)) + m_plane.ZAxis * Math.Sin(latitudeRadians);
    }
    public bool ClosestParameter(Point3d testPoint, out double longitudeRadians, out double latitudeRadians)
    {
      var v = testPoint - Center;
      double x = v * m_plane.XAxis, y = v * m_plane.YAxis, z = v * m_plane.ZAxis;
      longitudeRadians = Math.Atan2(y, x); if (longitudeRadians < 0) longitudeRadians += 2 * Math.PI;
      latitudeRadians = Math.Atan2(z, Math.Sqrt(x * x + y * y));
      return v.Length > 0;
    }
    public Point3d ClosestPoint(Point3d testPoint)
    {
      var v = testPoint - Center;
      if (!v.Unitize()) return NorthPole;
      return Center + v * m_radius;
    }
    public Circle LatitudeRadians(double radians)
    {
      var p = m_plane;
      p.Origin = m_plane.Origin + m_plane.ZAxis * (m_radius * Math.Sin(radians));
      return new Circle(p, m_radius * Math.Cos(radians));
    }
    public Circle LatitudeDegrees(double degrees) { return LatitudeRadians(RhinoMath.ToRadians(degrees)); }
    /// <summary>The meridian at the longitude: the great circle through both poles, starting on the equator.</summary>
    public Circle LongitudeRadians(double radians)
    {
      var direction = m_plane.XAxis * Math.Cos(radians) + m_plane.YAxis * Math.Sin(radians);
      return new Circle(new Plane(m_plane.Origin, direction, m_plane.ZAxis), m_radius);
    }
    public bool Transform(Transform xform)
    {
      var p = m_plane;
      var onSurface = xform * (m_plane.Origin + m_plane.XAxis * m_radius);
      if (!p.Transform(xform)) return false;
      m_plane = p;
      m_radius = p.Origin.DistanceTo(onSurface);
      return true;
    }
    public bool Translate(Vector3d delta) { m_plane.Origin = m_plane.Origin + delta; return true; }
    /// <summary>
    /// Always null in this stub, while RhinoCommon returns a closed brep of the sphere.
    /// </summary>
    public Brep ToBrep() { return null; }
    /// <summary>The half circle from pole to pole turned about the axis.</summary>
    public RevSurface ToRevSurface()
    {
      var p = m_plane;
      return RevSurface.Create(new ArcCurve(new Arc(new Plane(p.Origin, -p.ZAxis, p.XAxis), m_radius, Math.PI)), new Line(p.Origin, p.Origin + p.ZAxis), 0, 2 * Math.PI);
    }
    public NurbsSurface ToNurbsSurface() { return NurbsSurface.CreateFromSphere(this); }
  }
}
