// Stand-in for the older host API's 3D vector: real arithmetic.
using System;
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class On3dVector : IOn3dVector
  {
    public On3dVector() { }
    public On3dVector(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
    public On3dVector(IOn3dVector v) : this(v.x, v.y, v.z) { }
    public On3dVector(IOn3dPoint p) : this(p.x, p.y, p.z) { }
    public On3dVector(Vector3d v) : this(v.X, v.Y, v.Z) { }

    public double x { get; set; }
    public double y { get; set; }
    public double z { get; set; }
    public static On3dVector XAxis => new On3dVector(1, 0, 0);
    public static On3dVector YAxis => new On3dVector(0, 1, 0);
    public static On3dVector ZAxis => new On3dVector(0, 0, 1);
    public static On3dVector ZeroVector => new On3dVector(0, 0, 0);
    public void Set(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
    public double Length() { return Math.Sqrt(x * x + y * y + z * z); }
    public double LengthSquared() { return x * x + y * y + z * z; }
    /// <summary>1 when parallel, -1 when anti-parallel (within a degree), 0 otherwise.</summary>
    public int IsParallelTo(IOn3dVector other)
    {
      double la = Length(), lb = other.Length();
      if (la <= 0 || lb <= 0) return 0;
      double c = (x * other.x + y * other.y + z * other.z) / (la * lb);
      double tol = Math.Cos(Math.PI / 180.0);
      return c >= tol ? 1 : c <= -tol ? -1 : 0;
    }
    public bool IsTiny(double tinyTolerance) { return Math.Abs(x) <= tinyTolerance && Math.Abs(y) <= tinyTolerance && Math.Abs(z) <= tinyTolerance; }
    public bool IsTiny() { return IsTiny(OnUtil.On_ZERO_TOLERANCE); }
    public bool Rotate(double angle, IOn3dVector axis)
    {
      var v = new Vector3d(x, y, z);
      if (!v.Rotate(angle, new Vector3d(axis.x, axis.y, axis.z))) return false;
      Set(v.X, v.Y, v.Z);
      return true;
    }
    public bool IsZero() { return x == 0 && y == 0 && z == 0; }
    /// <summary>
    /// An infinite component passes this test, since only NaN and the unset value fail it.
    /// openNURBS, by contrast, also requires every component of a vector to be finite.
    /// </summary>
    public bool IsValid() { return x != OnUtil.On_UNSET_VALUE && y != OnUtil.On_UNSET_VALUE && z != OnUtil.On_UNSET_VALUE && !double.IsNaN(x + y + z); }
    public bool Unitize() { double l = Length(); if (l <= 0) return false; x /= l; y /= l; z /= l; return true; }
    public void Reverse() { x = -x; y = -y; z = -z; }
    public bool Transform(IOnXform xform) { var v = xform.ToTransform() * new Vector3d(x, y, z); Set(v.X, v.Y, v.Z); return true; }
    public Vector3d ToVector3d() { return new Vector3d(x, y, z); }

    public static On3dVector operator +(On3dVector a, IOn3dVector b) { return new On3dVector(a.x + b.x, a.y + b.y, a.z + b.z); }
    public static On3dVector operator -(On3dVector a, IOn3dVector b) { return new On3dVector(a.x - b.x, a.y - b.y, a.z - b.z); }
    public static On3dVector operator -(On3dVector a) { return new On3dVector(-a.x, -a.y, -a.z); }
    public static On3dVector operator *(On3dVector a, double s) { return new On3dVector(a.x * s, a.y * s, a.z * s); }
    public static On3dVector operator *(double s, On3dVector a) { return a * s; }
    public static double operator *(On3dVector a, On3dVector b) { return a.x * b.x + a.y * b.y + a.z * b.z; }
    public static On3dVector operator /(On3dVector a, double s) { return new On3dVector(a.x / s, a.y / s, a.z / s); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", x, y, z); }
  }
}
