// Stand-in for the host's axis-aligned bounding box value type: real arithmetic.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public struct BoundingBox
  {
    Point3d m_min, m_max;
    public BoundingBox(Point3d min, Point3d max) { m_min = min; m_max = max; }
    public BoundingBox(double minX, double minY, double minZ, double maxX, double maxY, double maxZ)
    { m_min = new Point3d(minX, minY, minZ); m_max = new Point3d(maxX, maxY, maxZ); }
    public BoundingBox(IEnumerable<Point3d> points) : this()
    {
      this = Unset;
      foreach (var p in points) Union(p);
    }
    public BoundingBox(IEnumerable<Point3d> points, Transform xform) : this()
    {
      this = Unset;
      foreach (var p in points) Union(xform * p);
    }

    public static BoundingBox Empty => new BoundingBox(new Point3d(1, 0, 0), new Point3d(-1, 0, 0));
    public static BoundingBox Unset => new BoundingBox(Point3d.Unset, Point3d.Unset);

    public Point3d Min { get { return m_min; } set { m_min = value; } }
    public Point3d Max { get { return m_max; } set { m_max = value; } }
    public bool IsValid => m_min.IsValid && m_max.IsValid && m_min.X <= m_max.X && m_min.Y <= m_max.Y && m_min.Z <= m_max.Z;
    public Point3d Center => 0.5 * (m_min + m_max);
    public Vector3d Diagonal => m_max - m_min;
    public double Area { get { var d = Diagonal; return 2 * (d.X * d.Y + d.Y * d.Z + d.Z * d.X); } }
    public double Volume { get { var d = Diagonal; return d.X * d.Y * d.Z; } }

    public bool IsDegenerate(double tolerance, out int count)
    {
      count = 0;
      var d = Diagonal;
      if (d.X <= tolerance) count++;
      if (d.Y <= tolerance) count++;
      if (d.Z <= tolerance) count++;
      return count > 0;
    }
    public int IsDegenerate(double tolerance)
    {
      if (!IsValid) return 4;
      IsDegenerate(tolerance, out int count);
      return count;
    }

    public Point3d[] GetCorners()
    {
      var a = m_min; var b = m_max;
      return new[]
      {
        new Point3d(a.X, a.Y, a.Z), new Point3d(b.X, a.Y, a.Z), new Point3d(b.X, b.Y, a.Z), new Point3d(a.X, b.Y, a.Z),
        new Point3d(a.X, a.Y, b.Z), new Point3d(b.X, a.Y, b.Z), new Point3d(b.X, b.Y, b.Z), new Point3d(a.X, b.Y, b.Z)
      };
    }
    public Line[] GetEdges()
    {
      var c = GetCorners();
      return new[]
      {
        new Line(c[0], c[1]), new Line(c[1], c[2]), new Line(c[2], c[3]), new Line(c[3], c[0]),
        new Line(c[4], c[5]), new Line(c[5], c[6]), new Line(c[6], c[7]), new Line(c[7], c[4]),
        new Line(c[0], c[4]), new Line(c[1], c[5]), new Line(c[2], c[6]), new Line(c[3], c[7])
      };
    }
    public Point3d Corner(bool minX, bool minY, bool minZ)
    {
      return new Point3d(minX ? m_min.X : m_max.X, minY ? m_min.Y : m_max.Y, minZ ? m_min.Z : m_max.Z);
    }
    public Point3d PointAt(double tx, double ty, double tz)
    {
      return new Point3d(m_min.X + tx * (m_max.X - m_min.X), m_min.Y + ty * (m_max.Y - m_min.Y), m_min.Z + tz * (m_max.Z - m_min.Z));
    }
    public Point3d ClosestPoint(Point3d point)
    {
      return new Point3d(Math.Max(m_min.X, Math.Min(m_max.X, point.X)), Math.Max(m_min.Y, Math.Min(m_max.Y, point.Y)), Math.Max(m_min.Z, Math.Min(m_max.Z, point.Z)));
    }
    public bool Contains(Point3d point) { return Contains(point, false); }
    public bool Contains(Point3d point, bool strict)
    {
      if (!IsValid || !point.IsValid) return false;
      if (strict)
        return point.X > m_min.X && point.X < m_max.X && point.Y > m_min.Y && point.Y < m_max.Y && point.Z > m_min.Z && point.Z < m_max.Z;
      return point.X >= m_min.X && point.X <= m_max.X && point.Y >= m_min.Y && point.Y <= m_max.Y && point.Z >= m_min.Z && point.Z <= m_max.Z;
    }
    public bool Contains(BoundingBox box) { return Contains(box.m_min) && Contains(box.m_max); }

    public void Union(Point3d point)
    {
      if (!point.IsValid) return;
      if (!IsValid) { m_min = point; m_max = point; return; }
      m_min = new Point3d(Math.Min(m_min.X, point.X), Math.Min(m_min.Y, point.Y), Math.Min(m_min.Z, point.Z));
      m_max = new Point3d(Math.Max(m_max.X, point.X), Math.Max(m_max.Y, point.Y), Math.Max(m_max.Z, point.Z));
    }
    public void Union(BoundingBox other)
    {
      if (!other.IsValid) return;
      if (!IsValid) { this = other; return; }
      Union(other.m_min); Union(other.m_max);
    }
    public static BoundingBox Union(BoundingBox a, BoundingBox b) { var r = a; r.Union(b); return r; }
    public static BoundingBox Intersection(BoundingBox a, BoundingBox b)
    {
      if (!a.IsValid || !b.IsValid) return Unset;
      var min = new Point3d(Math.Max(a.m_min.X, b.m_min.X), Math.Max(a.m_min.Y, b.m_min.Y), Math.Max(a.m_min.Z, b.m_min.Z));
      var max = new Point3d(Math.Min(a.m_max.X, b.m_max.X), Math.Min(a.m_max.Y, b.m_max.Y), Math.Min(a.m_max.Z, b.m_max.Z));
      var r = new BoundingBox(min, max);
      return r.IsValid ? r : Empty;
    }
    public void Inflate(double amount) { Inflate(amount, amount, amount); }
    public void Inflate(double x, double y, double z)
    {
      m_min = new Point3d(m_min.X - x, m_min.Y - y, m_min.Z - z);
      m_max = new Point3d(m_max.X + x, m_max.Y + y, m_max.Z + z);
    }
    public bool Transform(Transform xform)
    {
      if (!IsValid) return false;
      this = new BoundingBox(GetCorners(), xform);
      return IsValid;
    }
    /// <summary>
    /// Unlike RhinoCommon, whose MakeValid returns whether the box ended up valid, this stub
    /// returns nothing. It only swaps each axis's minimum and maximum into increasing order, so a
    /// box made of unset points stays unset.
    /// </summary>
    public void MakeValid()
    {
      var a = m_min; var b = m_max;
      m_min = new Point3d(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z));
      m_max = new Point3d(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z));
    }
    public Brep ToBrep() { return IsValid ? Brep.CreateFromBox(new Box(this)) : null; }
    public override string ToString() { return string.Format("{0} - {1}", m_min, m_max); }
  }
}
