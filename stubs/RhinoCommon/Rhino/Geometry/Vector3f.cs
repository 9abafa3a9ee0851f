// Stand-in for the host's single-precision 3-D vector value type.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Vector3f : IEquatable<Vector3f>
  {
    public float X, Y, Z;
    public Vector3f(float x, float y, float z) { X = x; Y = y; Z = z; }
    public static Vector3f Zero => new Vector3f(0, 0, 0);
    public static Vector3f ZAxis => new Vector3f(0, 0, 1);
    public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
    public bool IsValid => RhinoMath.IsValidSingle(X) && RhinoMath.IsValidSingle(Y) && RhinoMath.IsValidSingle(Z);
    public bool Unitize()
    {
      double len = Length;
      if (len <= 0) return false;
      X = (float)(X / len); Y = (float)(Y / len); Z = (float)(Z / len);
      return true;
    }
    public static Vector3f operator *(Vector3f v, float t) { return new Vector3f(v.X * t, v.Y * t, v.Z * t); }
    /// <summary>Dot product.</summary>
    public static float operator *(Vector3f a, Vector3f b) { return a.X * b.X + a.Y * b.Y + a.Z * b.Z; }
    public static Vector3f Unset => new Vector3f(RhinoMath.UnsetSingle, RhinoMath.UnsetSingle, RhinoMath.UnsetSingle);
    public static Vector3f operator -(Vector3f v) { return new Vector3f(-v.X, -v.Y, -v.Z); }
    public static Vector3f operator +(Vector3f a, Vector3f b) { return new Vector3f(a.X + b.X, a.Y + b.Y, a.Z + b.Z); }
    public static bool operator ==(Vector3f a, Vector3f b) { return a.X == b.X && a.Y == b.Y && a.Z == b.Z; }
    public static bool operator !=(Vector3f a, Vector3f b) { return !(a == b); }
    public static explicit operator Vector3f(Vector3d v) { return new Vector3f((float)v.X, (float)v.Y, (float)v.Z); }
    public bool Equals(Vector3f other) { return this == other; }
    public override bool Equals(object obj) { return obj is Vector3f v && this == v; }
    public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397) ^ (Z.GetHashCode() * 7919); }
    public override string ToString() { return ((Vector3d)this).ToString(); }
  }
}
