// Stand-in for the host's single-precision 2D point.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Point2f : IEquatable<Point2f>
  {
    public float X, Y;
    public Point2f(float x, float y) { X = x; Y = y; }
    public Point2f(double x, double y) { X = (float)x; Y = (float)y; }
    public static Point2f Unset => new Point2f(RhinoMath.UnsetSingle, RhinoMath.UnsetSingle);
    public bool IsValid => X != RhinoMath.UnsetSingle && Y != RhinoMath.UnsetSingle && !float.IsNaN(X) && !float.IsNaN(Y);
    public double DistanceTo(Point2f other) { double dx = other.X - X, dy = other.Y - Y; return Math.Sqrt(dx * dx + dy * dy); }
    public static implicit operator Point2d(Point2f p) { return new Point2d(p.X, p.Y); }
    public static bool operator ==(Point2f a, Point2f b) { return a.X == b.X && a.Y == b.Y; }
    public static bool operator !=(Point2f a, Point2f b) { return !(a == b); }
    public bool Equals(Point2f other) { return this == other; }
    public override bool Equals(object obj) { return obj is Point2f p && this == p; }
    public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() << 1); }
    public bool EpsilonEquals(Point2f other, float epsilon) { return Math.Abs(X - other.X) <= epsilon && Math.Abs(Y - other.Y) <= epsilon; }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1}", X, Y); }
  }
}
