// Stand-in for the host's single-precision 2D vector.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Vector2f : IEquatable<Vector2f>
  {
    public float X, Y;
    public Vector2f(float x, float y) { X = x; Y = y; }
    public double Length => Math.Sqrt(X * X + Y * Y);
    public static bool operator ==(Vector2f a, Vector2f b) { return a.X == b.X && a.Y == b.Y; }
    public static bool operator !=(Vector2f a, Vector2f b) { return !(a == b); }
    public bool Equals(Vector2f other) { return this == other; }
    public override bool Equals(object obj) { return obj is Vector2f v && this == v; }
    public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() << 1); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1}", X, Y); }
  }
}
