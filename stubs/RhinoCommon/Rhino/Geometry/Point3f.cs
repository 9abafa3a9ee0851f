// Stand-in for the host's single-precision 3-D point value type.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Point3f : IEquatable<Point3f>
  {
    public float X, Y, Z;
    public Point3f(float x, float y, float z) { X = x; Y = y; Z = z; }
    public static Point3f Origin => new Point3f(0, 0, 0);
    public static Point3f Unset => new Point3f(RhinoMath.UnsetSingle, RhinoMath.UnsetSingle, RhinoMath.UnsetSingle);
    public bool IsValid => RhinoMath.IsValidSingle(X) && RhinoMath.IsValidSingle(Y) && RhinoMath.IsValidSingle(Z);
    public double DistanceTo(Point3f other) { return ((Point3d)this).DistanceTo(other); }
    public static Vector3f operator -(Point3f a, Point3f b) { return new Vector3f(a.X - b.X, a.Y - b.Y, a.Z - b.Z); }
    public static Point3f operator +(Point3f a, Vector3f b) { return new Point3f(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static bool operator ==(Point3f a, Point3f b) { return a.X == b.X && a.Y == b.Y && a.Z == b.Z; }
    public static bool operator !=(Point3f a, Point3f b) { return !(a == b); }
    public static explicit operator Point3f(Point3d p) { return new Point3f((float)p.X, (float)p.Y, (float)p.Z); }
    public bool Equals(Point3f other) { return this == other; }
    public override bool Equals(object obj) { return obj is Point3f p && this == p; }
    public bool EpsilonEquals(Point3f other, float epsilon) { return Math.Abs(X - other.X) <= epsilon && Math.Abs(Y - other.Y) <= epsilon && Math.Abs(Z - other.Z) <= epsilon; }
        public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 7919); }
    public override string ToString() { return ((Point3d)this).ToString(); }
  }
}
