// Stand-in for the host's homogeneous 4-D point value type.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Point4d : Rhino.IEpsilonComparable<Point4d>
  {
    public double X, Y, Z, W;
    public Point4d(double x, double y, double z, double w) { X = x; Y = y; Z = z; W = w; }
    public Point4d(Point3d point) { X = point.X; Y = point.Y; Z = point.Z; W = 1.0; }
    public bool EpsilonEquals(Point4d other, double epsilon) { return RhinoMath.EpsilonEquals(X, other.X, epsilon) && RhinoMath.EpsilonEquals(Y, other.Y, epsilon) && RhinoMath.EpsilonEquals(Z, other.Z, epsilon) && RhinoMath.EpsilonEquals(W, other.W, epsilon); }
    public bool IsValid => RhinoMath.IsValidDouble(X) && RhinoMath.IsValidDouble(Y) && RhinoMath.IsValidDouble(Z) && RhinoMath.IsValidDouble(W);
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3}", X, Y, Z, W); }
  }
}
