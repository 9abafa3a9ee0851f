// Stand-in for the host's 3-D vector value type: real arithmetic.
using System;
using System.Globalization;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Vector3d : IEquatable<Vector3d>, IComparable<Vector3d>, Rhino.IEpsilonComparable<Vector3d>
  {
    public double X, Y, Z;
    public Vector3d(double x, double y, double z) { X = x; Y = y; Z = z; }
    // The host's own code names the coordinates by their field names.
    internal double m_x { get { return X; } set { X = value; } }
    internal double m_y { get { return Y; } set { Y = value; } }
    internal double m_z { get { return Z; } set { Z = value; } }
    public Vector3d(Point3d point) { X = point.X; Y = point.Y; Z = point.Z; }
    public Vector3d(Vector3d vector) { X = vector.X; Y = vector.Y; Z = vector.Z; }
    public Vector3d(Vector3f vector) { X = vector.X; Y = vector.Y; Z = vector.Z; }

    public static Vector3d Zero => new Vector3d(0, 0, 0);
    /// <summary>Splits the vector into s * a + t * b (least squares when it is not in their plane); false when a and b are parallel.</summary>
    public static bool Decompose(Vector3d vector, Vector3d a, Vector3d b, out double s, out double t)
    {
      double aa = a * a, ab = a * b, bb = b * b, va = vector * a, vb = vector * b;
      double det = aa * bb - ab * ab;
      if (!(Math.Abs(det) > 1e-300)) { s = 0; t = 0; return false; }
      s = (va * bb - vb * ab) / det;
      t = (vb * aa - va * ab) / det;
      return true;
    }
    public static Vector3d XAxis => new Vector3d(1, 0, 0);
    public static Vector3d YAxis => new Vector3d(0, 1, 0);
    public static Vector3d ZAxis => new Vector3d(0, 0, 1);
    public static Vector3d Unset => new Vector3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue);

    public double this[int index]
    {
      get { return index == 0 ? X : index == 1 ? Y : index == 2 ? Z : throw new IndexOutOfRangeException(); }
      set { if (index == 0) X = value; else if (index == 1) Y = value; else if (index == 2) Z = value; else throw new IndexOutOfRangeException(); }
    }

    public bool IsValid => RhinoMath.IsValidDouble(X) && RhinoMath.IsValidDouble(Y) && RhinoMath.IsValidDouble(Z);
    public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
    public double SquareLength => X * X + Y * Y + Z * Z;
    public bool IsZero => X == 0 && Y == 0 && Z == 0;
    public bool IsUnitVector => Math.Abs(Length - 1.0) <= RhinoMath.SqrtEpsilon;
    public bool IsTiny() { return IsTiny(RhinoMath.ZeroTolerance); }
    public bool IsTiny(double tolerance) { return Math.Abs(X) <= tolerance && Math.Abs(Y) <= tolerance && Math.Abs(Z) <= tolerance; }
    public double MaximumCoordinate => Math.Max(Math.Abs(X), Math.Max(Math.Abs(Y), Math.Abs(Z)));
    public double MinimumCoordinate => Math.Min(Math.Abs(X), Math.Min(Math.Abs(Y), Math.Abs(Z)));

    public bool Unitize()
    {
      double len = Length;
      if (len <= 0 || !RhinoMath.IsValidDouble(len)) return false;
      X /= len; Y /= len; Z /= len;
      return true;
    }
    public void Reverse() { X = -X; Y = -Y; Z = -Z; }
    public void Transform(Transform xform)
    {
      double x = xform.M00 * X + xform.M01 * Y + xform.M02 * Z;
      double y = xform.M10 * X + xform.M11 * Y + xform.M12 * Z;
      double z = xform.M20 * X + xform.M21 * Y + xform.M22 * Z;
      X = x; Y = y; Z = z;
    }
    /// <summary>
    /// Returns true for any angle and axis in this stub; RhinoCommon returns false and leaves the
    /// vector unchanged when the angle is not a valid number or the axis is not valid.
    /// </summary>
    public bool Rotate(double angleRadians, Vector3d rotationAxis)
    {
      var xf = Geometry.Transform.Rotation(angleRadians, rotationAxis, Point3d.Origin);
      Transform(xf);
      return true;
    }

    public bool PerpendicularTo(Vector3d other)
    {
      double x = Math.Abs(other.X), y = Math.Abs(other.Y), z = Math.Abs(other.Z);
      if (y > x && y > z) this = new Vector3d(other.Y, -other.X, 0);
      else if (x > z) this = new Vector3d(-other.Y, other.X, 0);
      else this = new Vector3d(0, other.Z, -other.Y);
      if (IsZero) return false;
      return true;
    }

    /// <summary>1 parallel, -1 antiparallel, 0 not parallel.</summary>
    public int IsParallelTo(Vector3d other) { return IsParallelTo(other, RhinoMath.DefaultAngleTolerance); }
    public int IsParallelTo(Vector3d other, double angleTolerance)
    {
      double l = Length * other.Length;
      if (l <= 0) return 0;
      double c = (this * other) / l;
      double ct = Math.Cos(angleTolerance);
      if (c >= ct) return 1;
      if (c <= -ct) return -1;
      return 0;
    }
    public bool IsPerpendicularTo(Vector3d other) { return IsPerpendicularTo(other, RhinoMath.DefaultAngleTolerance); }
    public bool IsPerpendicularTo(Vector3d other, double angleTolerance)
    {
      double l = Length * other.Length;
      if (l <= 0) return false;
      return Math.Abs((this * other) / l) <= Math.Sin(angleTolerance);
    }

    public static Vector3d CrossProduct(Vector3d a, Vector3d b)
    {
      return new Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
    }
    public static double Multiply(Vector3d a, Vector3d b) { return a * b; }
    public static Vector3d Multiply(Vector3d a, double t) { return a * t; }
    public static Vector3d Add(Vector3d a, Vector3d b) { return a + b; }
    public static Vector3d Subtract(Vector3d a, Vector3d b) { return a - b; }
    public static Vector3d Negate(Vector3d a) { return -a; }
    public static double VectorAngle(Vector3d a, Vector3d b)
    {
      if (!a.Unitize() || !b.Unitize()) return RhinoMath.UnsetValue;
      double d = Math.Max(-1.0, Math.Min(1.0, a * b));
      return Math.Acos(d);
    }
    /// <summary>The angle from a to b measured around the normal, in [0, 2π).</summary>
    public static double VectorAngle(Vector3d a, Vector3d b, Vector3d vNormal)
    {
      return VectorAngle(a, b, new Plane(Point3d.Origin, vNormal));
    }
    public static double VectorAngle(Vector3d a, Vector3d b, Plane plane)
    {
      var pa = new Vector3d(a * plane.XAxis, a * plane.YAxis, 0);
      var pb = new Vector3d(b * plane.XAxis, b * plane.YAxis, 0);
      if (!pa.Unitize() || !pb.Unitize()) return RhinoMath.UnsetValue;
      double angle = Math.Atan2(pb.Y, pb.X) - Math.Atan2(pa.Y, pa.X);
      if (angle < 0) angle += 2 * Math.PI;
      return angle;
    }

    public static Vector3d operator +(Vector3d a, Vector3d b) { return new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static Vector3d operator -(Vector3d a, Vector3d b) { return new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
    public static Vector3d operator -(Vector3d a) { return new Vector3d(-a.X, -a.Y, -a.Z); }
    public static Vector3d operator *(Vector3d v, double t) { return new Vector3d(v.X * t, v.Y * t, v.Z * t); }
    public static Vector3d operator *(double t, Vector3d v) { return new Vector3d(v.X * t, v.Y * t, v.Z * t); }
    public static Vector3d operator /(Vector3d v, double t) { return new Vector3d(v.X / t, v.Y / t, v.Z / t); }
    public static double operator *(Vector3d a, Vector3d b) { return a.X * b.X + a.Y * b.Y + a.Z * b.Z; }
    public static bool operator ==(Vector3d a, Vector3d b) { return a.X == b.X && a.Y == b.Y && a.Z == b.Z; }
    public static bool operator !=(Vector3d a, Vector3d b) { return !(a == b); }
    public static implicit operator Vector3d(Vector3f v) { return new Vector3d(v.X, v.Y, v.Z); }
    public static explicit operator Vector3d(Point3d p) { return new Vector3d(p.X, p.Y, p.Z); }

    public bool EpsilonEquals(Vector3d other, double epsilon)
    {
      return RhinoMath.EpsilonEquals(X, other.X, epsilon) && RhinoMath.EpsilonEquals(Y, other.Y, epsilon) && RhinoMath.EpsilonEquals(Z, other.Z, epsilon);
    }
    public int CompareTo(Vector3d other)
    {
      if (X < other.X) return -1; if (X > other.X) return 1;
      if (Y < other.Y) return -1; if (Y > other.Y) return 1;
      if (Z < other.Z) return -1; if (Z > other.Z) return 1;
      return 0;
    }
    public bool Equals(Vector3d other) { return this == other; }
    public override bool Equals(object obj) { return obj is Vector3d v && this == v; }
    public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 7919); }
    public override string ToString()
    {
      var c = CultureInfo.InvariantCulture;
      return string.Format("{0},{1},{2}", X.ToString(c), Y.ToString(c), Z.ToString(c));
    }
  }
}
