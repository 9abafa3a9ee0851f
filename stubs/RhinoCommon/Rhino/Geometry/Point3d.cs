// Stand-in for the host's 3-D point value type: real arithmetic.
using System;
using System.Globalization;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Point3d : IEquatable<Point3d>, IComparable<Point3d>, Rhino.IEpsilonComparable<Point3d>
  {
    public double X, Y, Z;
    public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
    // The host's own code names the coordinates by their field names.
    internal double m_x { get { return X; } set { X = value; } }
    internal double m_y { get { return Y; } set { Y = value; } }
    internal double m_z { get { return Z; } set { Z = value; } }
    public Point3d(Point3d point) { X = point.X; Y = point.Y; Z = point.Z; }
    public Point3d(Vector3d vector) { X = vector.X; Y = vector.Y; Z = vector.Z; }
    public Point3d(Point3f point) { X = point.X; Y = point.Y; Z = point.Z; }
    public Point3d(Point4d point) { double w = point.W == 0 ? 1 : point.W; X = point.X / w; Y = point.Y / w; Z = point.Z / w; }

    public static Point3d Origin => new Point3d(0, 0, 0);
    public static Point3d Unset => new Point3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue);

    public bool IsValid => RhinoMath.IsValidDouble(X) && RhinoMath.IsValidDouble(Y) && RhinoMath.IsValidDouble(Z);
    public double MaximumCoordinate => Math.Max(Math.Abs(X), Math.Max(Math.Abs(Y), Math.Abs(Z)));
    public double MinimumCoordinate => Math.Min(Math.Abs(X), Math.Min(Math.Abs(Y), Math.Abs(Z)));

    public double this[int index]
    {
      get { return index == 0 ? X : index == 1 ? Y : index == 2 ? Z : throw new IndexOutOfRangeException(); }
      set { if (index == 0) X = value; else if (index == 1) Y = value; else if (index == 2) Z = value; else throw new IndexOutOfRangeException(); }
    }

    public double DistanceTo(Point3d other) { return Math.Sqrt(DistanceToSquared(other)); }
    public double DistanceToSquared(Point3d other) { double dx = X - other.X, dy = Y - other.Y, dz = Z - other.Z; return dx * dx + dy * dy + dz * dz; }

    public void Transform(Transform xform) { this = xform * this; }

    public bool EpsilonEquals(Point3d other, double epsilon)
    {
      return RhinoMath.EpsilonEquals(X, other.X, epsilon) && RhinoMath.EpsilonEquals(Y, other.Y, epsilon) && RhinoMath.EpsilonEquals(Z, other.Z, epsilon);
    }

    public static Point3d Interpolate(Point3d pA, Point3d pB, double t)
    {
      return new Point3d(pA.X + t * (pB.X - pA.X), pA.Y + t * (pB.Y - pA.Y), pA.Z + t * (pB.Z - pA.Z));
    }

    public static Point3d Add(Point3d point, Vector3d vector) { return point + vector; }
    public static Vector3d Subtract(Point3d a, Point3d b) { return a - b; }
    public static Point3d Multiply(Point3d point, double t) { return point * t; }
    public static Point3d Divide(Point3d point, double t) { return point / t; }

    public static Point3d[] CullDuplicates(System.Collections.Generic.IEnumerable<Point3d> points, double tolerance)
    {
      var list = new System.Collections.Generic.List<Point3d>();
      foreach (var p in points)
      {
        bool dup = false;
        foreach (var q in list) if (p.DistanceTo(q) <= tolerance) { dup = true; break; }
        if (!dup) list.Add(p);
      }
      return list.ToArray();
    }

    public static Point3d operator +(Point3d a, Point3d b) { return new Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static Point3d operator +(Point3d a, Vector3d b) { return new Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static Point3d operator +(Vector3d a, Point3d b) { return new Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static Point3d operator +(Point3d a, Vector3f b) { return new Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static Point3d operator -(Point3d a, Vector3d b) { return new Point3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
    public static Vector3d operator -(Point3d a, Point3d b) { return new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
    public static Point3d operator -(Point3d a) { return new Point3d(-a.X, -a.Y, -a.Z); }
    public static Point3d operator *(Point3d p, double t) { return new Point3d(p.X * t, p.Y * t, p.Z * t); }
    public static Point3d operator *(double t, Point3d p) { return new Point3d(p.X * t, p.Y * t, p.Z * t); }
    public static Point3d operator /(Point3d p, double t) { return new Point3d(p.X / t, p.Y / t, p.Z / t); }
    public static bool operator ==(Point3d a, Point3d b) { return a.X == b.X && a.Y == b.Y && a.Z == b.Z; }
    public static bool operator !=(Point3d a, Point3d b) { return !(a == b); }
    public static bool operator <(Point3d a, Point3d b) { return a.CompareTo(b) < 0; }
    public static bool operator >(Point3d a, Point3d b) { return a.CompareTo(b) > 0; }
    public static implicit operator Point3d(Point3f p) { return new Point3d(p.X, p.Y, p.Z); }
    public static explicit operator Point3d(Vector3d v) { return new Point3d(v.X, v.Y, v.Z); }
    public static explicit operator Point3d(Point2d p) { return new Point3d(p.X, p.Y, 0); }
    public static implicit operator Point4d(Point3d p) { return new Point4d(p.X, p.Y, p.Z, 1.0); }

    public int CompareTo(Point3d other)
    {
      if (X < other.X) return -1; if (X > other.X) return 1;
      if (Y < other.Y) return -1; if (Y > other.Y) return 1;
      if (Z < other.Z) return -1; if (Z > other.Z) return 1;
      return 0;
    }
    public bool Equals(Point3d other) { return this == other; }
    public override bool Equals(object obj) { return obj is Point3d p && this == p; }
    public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 7919); }

    public override string ToString()
    {
      var c = CultureInfo.InvariantCulture;
      return string.Format("{0},{1},{2}", X.ToString(c), Y.ToString(c), Z.ToString(c));
    }
    public string ToString(string format, IFormatProvider provider)
    {
      return string.Format("{0},{1},{2}", X.ToString(format, provider), Y.ToString(format, provider), Z.ToString(format, provider));
    }

    /// <summary>Reads "x,y,z" or "x,y" (z = 0).</summary>
    public static bool TryParse(string input, out Point3d result)
    {
      result = Unset;
      if (string.IsNullOrWhiteSpace(input)) return false;
      var parts = input.Split(',');
      if (parts.Length < 2 || parts.Length > 3) return false;
      var v = new double[3];
      for (int i = 0; i < parts.Length; i++)
        if (!double.TryParse(parts[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out v[i])) return false;
      result = new Point3d(v[0], v[1], v[2]);
      return true;
    }
  }
}
