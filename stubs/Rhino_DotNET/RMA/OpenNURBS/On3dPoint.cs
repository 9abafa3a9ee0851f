// Stand-in for the older host API's 3D point: real arithmetic.
using System;
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class On3dPoint : IOn3dPoint
  {
    public On3dPoint() { }
    public On3dPoint(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
    public On3dPoint(IOn3dPoint p) : this(p.x, p.y, p.z) { }
    public On3dPoint(IOn3dVector v) : this(v.x, v.y, v.z) { }
    public On3dPoint(Point3d p) : this(p.X, p.Y, p.Z) { }

    public double x { get; set; }
    public double y { get; set; }
    public double z { get; set; }
    public static On3dPoint Origin => new On3dPoint(0, 0, 0);
    public static On3dPoint UnsetPoint => new On3dPoint(OnUtil.On_UNSET_VALUE, OnUtil.On_UNSET_VALUE, OnUtil.On_UNSET_VALUE);
    public void Set(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
    /// <summary>
    /// An infinite coordinate passes this test, since only NaN and the unset value fail it.
    /// openNURBS, by contrast, also requires every coordinate of a point to be finite.
    /// </summary>
    public bool IsValid() { return x != OnUtil.On_UNSET_VALUE && y != OnUtil.On_UNSET_VALUE && z != OnUtil.On_UNSET_VALUE && !double.IsNaN(x + y + z); }
    public double DistanceTo(IOn3dPoint p) { double dx = p.x - x, dy = p.y - y, dz = p.z - z; return Math.Sqrt(dx * dx + dy * dy + dz * dz); }
    public bool Transform(IOnXform xform) { var q = xform.ToTransform() * new Point3d(x, y, z); Set(q.X, q.Y, q.Z); return true; }
    public Point3d ToPoint3d() { return new Point3d(x, y, z); }

    public static On3dPoint operator +(On3dPoint a, IOn3dVector v) { return new On3dPoint(a.x + v.x, a.y + v.y, a.z + v.z); }
    public static On3dPoint operator +(On3dPoint a, On3dPoint b) { return new On3dPoint(a.x + b.x, a.y + b.y, a.z + b.z); }
    public static On3dPoint operator -(On3dPoint a, IOn3dVector v) { return new On3dPoint(a.x - v.x, a.y - v.y, a.z - v.z); }
    public static On3dVector operator -(On3dPoint a, On3dPoint b) { return new On3dVector(a.x - b.x, a.y - b.y, a.z - b.z); }
    public static On3dPoint operator *(On3dPoint a, double s) { return new On3dPoint(a.x * s, a.y * s, a.z * s); }
    public static On3dPoint operator *(double s, On3dPoint a) { return a * s; }
    public static On3dPoint operator /(On3dPoint a, double s) { return new On3dPoint(a.x / s, a.y / s, a.z / s); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", x, y, z); }
  }
}
