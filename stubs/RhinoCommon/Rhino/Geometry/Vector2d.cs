// Stand-in for the host's 2-D vector value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Vector2d : IEquatable<Vector2d>
  {
    public double X, Y;
    public bool IsValid => RhinoMath.IsValidDouble(X) && RhinoMath.IsValidDouble(Y);
    public Vector2d(double x, double y) { X = x; Y = y; }
    public static Vector2d Zero => new Vector2d(0, 0);
    public double Length => Math.Sqrt(X * X + Y * Y);
    public bool Unitize() { double l = Length; if (l <= 0) return false; X /= l; Y /= l; return true; }
    public static Vector2d operator *(Vector2d v, double t) { return new Vector2d(v.X * t, v.Y * t); }
    public static Vector2d operator *(double t, Vector2d v) { return v * t; }
    public static Vector2d operator /(Vector2d v, double t) { return new Vector2d(v.X / t, v.Y / t); }
    public static double operator *(Vector2d a, Vector2d b) { return a.X * b.X + a.Y * b.Y; }
    public static Vector2d operator +(Vector2d a, Vector2d b) { return new Vector2d(a.X + b.X, a.Y + b.Y); }
    public static Vector2d operator -(Vector2d a, Vector2d b) { return new Vector2d(a.X - b.X, a.Y - b.Y); }
    public static bool operator ==(Vector2d a, Vector2d b) { return a.X == b.X && a.Y == b.Y; }
    public static bool operator !=(Vector2d a, Vector2d b) { return !(a == b); }
    public bool Equals(Vector2d other) { return this == other; }
    public override bool Equals(object obj) { return obj is Vector2d v && this == v; }
    public bool EpsilonEquals(Vector2d other, double epsilon) { return RhinoMath.EpsilonEquals(X, other.X, epsilon) && RhinoMath.EpsilonEquals(Y, other.Y, epsilon); }
        public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1}", X, Y); }
  }
}
