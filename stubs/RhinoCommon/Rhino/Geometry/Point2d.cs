// Stand-in for the host's 2-D point value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Point2d : IEquatable<Point2d>, Rhino.IEpsilonComparable<Point2d>
  {
    public double X, Y;
    public double this[int index]
    {
      get { return index == 0 ? X : index == 1 ? Y : throw new IndexOutOfRangeException(); }
      set { if (index == 0) X = value; else if (index == 1) Y = value; else throw new IndexOutOfRangeException(); }
    }
    public Point2d(double x, double y) { X = x; Y = y; }
    public Point2d(Point3d point) { X = point.X; Y = point.Y; }
    public static Point2d Origin => new Point2d(0, 0);
    public static Point2d Unset => new Point2d(RhinoMath.UnsetValue, RhinoMath.UnsetValue);
    public bool IsValid => RhinoMath.IsValidDouble(X) && RhinoMath.IsValidDouble(Y);
    public double DistanceTo(Point2d other) { double dx = X - other.X, dy = Y - other.Y; return Math.Sqrt(dx * dx + dy * dy); }
    public static Point2d operator +(Point2d a, Point2d b) { return new Point2d(a.X + b.X, a.Y + b.Y); }
    public static Point2d operator *(double t, Point2d p) { return new Point2d(p.X * t, p.Y * t); }
    public static Point2d operator +(Point2d a, Vector2d b) { return new Point2d(a.X + b.X, a.Y + b.Y); }
    public static Point2d operator -(Point2d a, Vector2d b) { return new Point2d(a.X - b.X, a.Y - b.Y); }
    public static Vector2d operator -(Point2d a, Point2d b) { return new Vector2d(a.X - b.X, a.Y - b.Y); }
    public static Point2d operator *(Point2d p, double t) { return new Point2d(p.X * t, p.Y * t); }
    public static Point2d operator /(Point2d p, double t) { return new Point2d(p.X / t, p.Y / t); }
    public double DistanceToSquared(Point2d other) { double dx = X - other.X, dy = Y - other.Y; return dx * dx + dy * dy; }
    public static bool operator ==(Point2d a, Point2d b) { return a.X == b.X && a.Y == b.Y; }
    public static bool operator !=(Point2d a, Point2d b) { return !(a == b); }
    public bool Equals(Point2d other) { return this == other; }
    public override bool Equals(object obj) { return obj is Point2d p && this == p; }
    public bool EpsilonEquals(Point2d other, double epsilon) { return RhinoMath.EpsilonEquals(X, other.X, epsilon) && RhinoMath.EpsilonEquals(Y, other.Y, epsilon); }
        public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1}", X, Y); }
  }
}
