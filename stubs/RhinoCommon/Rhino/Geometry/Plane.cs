// Stand-in for the host's plane value type (origin and orthonormal frame): real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Plane : IEquatable<Plane>, Rhino.IEpsilonComparable<Plane>
  {
    Point3d m_origin;
    Vector3d m_x, m_y, m_z;

    public Plane(Point3d origin, Vector3d normal)
    {
      m_origin = origin;
      m_z = normal; m_z.Unitize();
      m_x = new Vector3d(); m_x.PerpendicularTo(m_z); m_x.Unitize();
      m_y = Vector3d.CrossProduct(m_z, m_x); m_y.Unitize();
    }

    public Plane(Point3d origin, Vector3d xDirection, Vector3d yDirection)
    {
      m_origin = origin;
      m_x = xDirection; m_x.Unitize();
      m_y = yDirection - (yDirection * m_x) * m_x; m_y.Unitize();
      m_z = Vector3d.CrossProduct(m_x, m_y); m_z.Unitize();
    }

    public Plane(Point3d origin, Point3d xPoint, Point3d yPoint) : this(origin, xPoint - origin, yPoint - origin) { }
    /// <summary>The plane through three points: at the first, its X axis towards the second.</summary>
    public static Plane CreateFromPoints(Point3d origin, Point3d xPoint, Point3d yPoint) { return new Plane(origin, xPoint, yPoint); }

    public Plane(Plane other) { this = other; }

    public Plane(double a, double b, double c, double d)
      : this(Point3d.Origin - new Vector3d(a, b, c) * (d / (a * a + b * b + c * c)), new Vector3d(a, b, c)) { }

    public static Plane WorldXY => new Plane { m_origin = Point3d.Origin, m_x = Vector3d.XAxis, m_y = Vector3d.YAxis, m_z = Vector3d.ZAxis };
    public static Plane WorldYZ => new Plane { m_origin = Point3d.Origin, m_x = Vector3d.YAxis, m_y = Vector3d.ZAxis, m_z = Vector3d.XAxis };
    public static Plane WorldZX => new Plane { m_origin = Point3d.Origin, m_x = Vector3d.ZAxis, m_y = Vector3d.XAxis, m_z = Vector3d.YAxis };
    public static Plane Unset => new Plane { m_origin = Point3d.Unset, m_x = Vector3d.Unset, m_y = Vector3d.Unset, m_z = Vector3d.Unset };

    public Point3d Origin { get { return m_origin; } set { m_origin = value; } }
    public double OriginX { get { return m_origin.X; } set { m_origin.X = value; } }
    public double OriginY { get { return m_origin.Y; } set { m_origin.Y = value; } }
    public double OriginZ { get { return m_origin.Z; } set { m_origin.Z = value; } }
    public Vector3d XAxis { get { return m_x; } set { m_x = value; } }
    public Vector3d YAxis { get { return m_y; } set { m_y = value; } }
    public Vector3d ZAxis { get { return m_z; } set { m_z = value; } }
    public Vector3d Normal => m_z;

    /// <summary>
    /// Only coordinate validity and a nonzero Z length are checked here, while the host's plane
    /// also requires its three axes to form an orthonormal right-handed frame, so axes put in
    /// through the XAxis, YAxis or ZAxis setters can pass this test and fail the host's.
    /// </summary>
    public bool IsValid => m_origin.IsValid && m_x.IsValid && m_y.IsValid && m_z.IsValid && m_z.Length > 0;

    public Point3d PointAt(double u, double v) { return m_origin + u * m_x + v * m_y; }
    public Point3d PointAt(double u, double v, double w) { return m_origin + u * m_x + v * m_y + w * m_z; }

    public bool ClosestParameter(Point3d testPoint, out double s, out double t)
    {
      var v = testPoint - m_origin;
      s = v * m_x; t = v * m_y;
      return true;
    }
    public Point3d ClosestPoint(Point3d testPoint)
    {
      ClosestParameter(testPoint, out double s, out double t);
      return PointAt(s, t);
    }
    public double DistanceTo(Point3d testPoint) { return (testPoint - m_origin) * m_z; }

    /// <summary>The plane equation a*x + b*y + c*z + d = 0.</summary>
    public double[] GetPlaneEquation()
    {
      return new[] { m_z.X, m_z.Y, m_z.Z, -(m_z.X * m_origin.X + m_z.Y * m_origin.Y + m_z.Z * m_origin.Z) };
    }
    public double ValueAt(Point3d p) { var e = GetPlaneEquation(); return e[0] * p.X + e[1] * p.Y + e[2] * p.Z + e[3]; }

    public bool RemapToPlaneSpace(Point3d ptSample, out Point3d ptPlane)
    {
      var v = ptSample - m_origin;
      ptPlane = new Point3d(v * m_x, v * m_y, v * m_z);
      return true;
    }

    public bool Transform(Transform xform)
    {
      var o = xform * m_origin;
      var x = xform * (m_origin + m_x) - o;
      var y = xform * (m_origin + m_y) - o;
      this = new Plane(o, x, y);
      return IsValid;
    }
    public bool Translate(Vector3d delta) { m_origin += delta; return true; }
    public bool Rotate(double angle, Vector3d axis) { return Transform(Geometry.Transform.Rotation(angle, axis, m_origin)); }
    public bool Rotate(double angle, Vector3d axis, Point3d centerOfRotation) { return Transform(Geometry.Transform.Rotation(angle, axis, centerOfRotation)); }
    public void Flip() { var t = m_x; m_x = m_y; m_y = t; m_z = -m_z; }
    /// <summary>
    /// This stub stores no plane equation: GetPlaneEquation and ValueAt rebuild it from the origin
    /// and Z axis on every call, so nothing is recomputed here and the call only reports IsValid,
    /// where the host refreshes its stored equation after the axes or origin change.
    /// </summary>
    public bool UpdateEquation() { return IsValid; }
    public Plane Clone() { return this; }

    /// <summary>The extents of the plane where it passes through the box (false when it misses the box).</summary>
    public bool ExtendThroughBox(BoundingBox box, out Interval s, out Interval t)
    {
      s = Interval.Unset; t = Interval.Unset;
      if (!IsValid || !box.IsValid) return false;
      var corners = box.GetCorners();
      var cut = new System.Collections.Generic.List<Point3d>();
      foreach (var c in corners) if (DistanceTo(c) == 0) cut.Add(c);
      for (int i = 0; i < 8; i++)
        for (int j = i + 1; j < 8; j++)
        {
          // The box edges join corners that differ in one coordinate.
          var a = corners[i]; var b = corners[j];
          int same = (a.X == b.X ? 1 : 0) + (a.Y == b.Y ? 1 : 0) + (a.Z == b.Z ? 1 : 0);
          if (same != 2) continue;
          double da = DistanceTo(a), db = DistanceTo(b);
          if (da * db < 0) cut.Add(a + (b - a) * (da / (da - db)));
        }
      if (cut.Count == 0) return false;
      double s0 = double.MaxValue, s1 = double.MinValue, t0 = double.MaxValue, t1 = double.MinValue;
      foreach (var p in cut)
      {
        ClosestParameter(p, out double u, out double v);
        s0 = Math.Min(s0, u); s1 = Math.Max(s1, u); t0 = Math.Min(t0, v); t1 = Math.Max(t1, v);
      }
      s = new Interval(s0, s1); t = new Interval(t0, t1);
      return true;
    }

    public static bool operator ==(Plane a, Plane b) { return a.m_origin == b.m_origin && a.m_x == b.m_x && a.m_y == b.m_y && a.m_z == b.m_z; }
    public static bool operator !=(Plane a, Plane b) { return !(a == b); }
    public bool Equals(Plane other) { return this == other; }
    public override bool Equals(object obj) { return obj is Plane p && this == p; }
    public override int GetHashCode() { return m_origin.GetHashCode() ^ m_z.GetHashCode(); }
    public bool EpsilonEquals(Plane other, double epsilon)
    {
      return m_origin.EpsilonEquals(other.m_origin, epsilon) && m_x.EpsilonEquals(other.m_x, epsilon) && m_y.EpsilonEquals(other.m_y, epsilon) && m_z.EpsilonEquals(other.m_z, epsilon);
    }
    public override string ToString() { return string.Format("Origin={0} XAxis={1}, YAxis={2}, ZAxis={3}", m_origin, m_x, m_y, m_z); }

    /// <summary>Least-squares plane through points (principal axes of their scatter).</summary>
    public static PlaneFitResult FitPlaneToPoints(System.Collections.Generic.IEnumerable<Point3d> points, out Plane plane, out double maximumDeviation)
    {
      var list = new System.Collections.Generic.List<Point3d>(points);
      var rc = FitPlaneToPoints(list, out plane);
      maximumDeviation = 0;
      if (rc != PlaneFitResult.Failure)
        foreach (var p in list) maximumDeviation = Math.Max(maximumDeviation, Math.Abs(plane.DistanceTo(p)));
      return rc;
    }
    public static PlaneFitResult FitPlaneToPoints(System.Collections.Generic.IEnumerable<Point3d> points, out Plane plane)
    {
      var list = new System.Collections.Generic.List<Point3d>(points);
      plane = Unset;
      if (list.Count < 3) return PlaneFitResult.Failure;
      var c = new Point3d();
      foreach (var p in list) c += p;
      c /= list.Count;
      double xx = 0, xy = 0, xz = 0, yy = 0, yz = 0, zz = 0;
      foreach (var p in list) { var d = p - c; xx += d.X * d.X; xy += d.X * d.Y; xz += d.X * d.Z; yy += d.Y * d.Y; yz += d.Y * d.Z; zz += d.Z * d.Z; }
      double detX = yy * zz - yz * yz, detY = xx * zz - xz * xz, detZ = xx * yy - xy * xy;
      double max = Math.Max(detX, Math.Max(detY, detZ));
      if (max <= 0) return PlaneFitResult.Failure;
      Vector3d n = max == detX ? new Vector3d(detX, xz * yz - xy * zz, xy * yz - xz * yy)
        : max == detY ? new Vector3d(xz * yz - xy * zz, detY, xy * xz - yz * xx)
        : new Vector3d(xy * yz - xz * yy, xy * xz - yz * xx, detZ);
      plane = new Plane(c, n);
      double maxd = 0;
      foreach (var p in list) maxd = Math.Max(maxd, Math.Abs(plane.DistanceTo(p)));
      return maxd <= RhinoMath.ZeroTolerance ? PlaneFitResult.Success : PlaneFitResult.Inconclusive;
    }
  }
}
