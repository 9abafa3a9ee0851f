// Stand-in for the host's line segment value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Line : IEquatable<Line>, Rhino.IEpsilonComparable<Line>
  {
    internal Point3d m_from, m_to;
    public Line(Point3d from, Point3d to) { m_from = from; m_to = to; }
    public Line(Point3d start, Vector3d span) { m_from = start; m_to = start + span; }
    public Line(Point3d start, Vector3d direction, double length)
    {
      var d = direction; d.Unitize();
      m_from = start; m_to = start + d * length;
    }
    public Line(double x0, double y0, double z0, double x1, double y1, double z1)
    { m_from = new Point3d(x0, y0, z0); m_to = new Point3d(x1, y1, z1); }

    public static Line Unset => new Line(Point3d.Unset, Point3d.Unset);

    public Point3d From { get { return m_from; } set { m_from = value; } }
    public Point3d To { get { return m_to; } set { m_to = value; } }
    public double FromX { get { return m_from.X; } set { m_from.X = value; } }
    public double FromY { get { return m_from.Y; } set { m_from.Y = value; } }
    public double FromZ { get { return m_from.Z; } set { m_from.Z = value; } }
    public double ToX { get { return m_to.X; } set { m_to.X = value; } }
    public double ToY { get { return m_to.Y; } set { m_to.Y = value; } }
    public double ToZ { get { return m_to.Z; } set { m_to.Z = value; } }
    public bool IsValid => m_from.IsValid && m_to.IsValid && m_from != m_to;
    public double Length { get { return m_from.DistanceTo(m_to); } set { var d = UnitTangent; m_to = m_from + d * value; } }
    public Vector3d Direction => m_to - m_from;
    public Vector3d UnitTangent { get { var d = Direction; d.Unitize(); return d; } }
    public Point3d PointAt(double t) { return (1 - t) * m_from + t * m_to; }
    public Point3d PointAtLength(double distance) { return m_from + UnitTangent * distance; }
    public double ClosestParameter(Point3d testPoint)
    {
      var d = Direction; double dd = d * d;
      if (dd == 0) return 0;
      return ((testPoint - m_from) * d) / dd;
    }
    public Point3d ClosestPoint(Point3d testPoint, bool limitToFiniteSegment)
    {
      double t = ClosestParameter(testPoint);
      if (limitToFiniteSegment) t = Math.Max(0, Math.Min(1, t));
      return PointAt(t);
    }
    public double DistanceTo(Point3d testPoint, bool limitToFiniteSegment) { return ClosestPoint(testPoint, limitToFiniteSegment).DistanceTo(testPoint); }
    public double MinimumDistanceTo(Point3d testPoint) { return DistanceTo(testPoint, true); }
    public void Flip() { var t = m_from; m_from = m_to; m_to = t; }
    public bool Transform(Transform xform) { m_from = xform * m_from; m_to = xform * m_to; return true; }
    /// <summary>
    /// Unlike RhinoCommon, which returns false and leaves the line as it is when the line is
    /// invalid or has zero length, this stub extends along whatever UnitTangent gives and reports
    /// true in every case.
    /// </summary>
    public bool Extend(double startLength, double endLength)
    {
      var d = UnitTangent;
      m_from -= d * startLength; m_to += d * endLength;
      return true;
    }
    public BoundingBox BoundingBox => new BoundingBox(new[] { m_from, m_to });
    /// <summary>Extends the line both ways until it spans the box's corners projected on it (not the shortest such line).</summary>
    public bool ExtendThroughBox(BoundingBox box) { return ExtendThroughBox(box, 0.0); }
    public bool ExtendThroughBox(BoundingBox box, double additionalLength)
    {
      if (!box.IsValid || !IsValid || Length <= 0) return false;
      var d = UnitTangent;
      double min = double.MaxValue, max = double.MinValue;
      foreach (var c in box.GetCorners()) { double t = (c - m_from) * d; min = Math.Min(min, t); max = Math.Max(max, t); }
      var from = m_from;
      m_from = from + d * (min - additionalLength);
      m_to = from + d * (max + additionalLength);
      return true;
    }
    public NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromLine(this); }
    public static bool operator ==(Line a, Line b) { return a.m_from == b.m_from && a.m_to == b.m_to; }
    public static bool operator !=(Line a, Line b) { return !(a == b); }
    public bool Equals(Line other) { return this == other; }
    public override bool Equals(object obj) { return obj is Line l && this == l; }
    public override int GetHashCode() { return m_from.GetHashCode() ^ (m_to.GetHashCode() * 397); }
    public bool EpsilonEquals(Line other, double epsilon) { return m_from.EpsilonEquals(other.m_from, epsilon) && m_to.EpsilonEquals(other.m_to, epsilon); }
    public override string ToString() { return string.Format("{0},{1}", m_from, m_to); }

    /// <summary>A plane through the line with its origin at the start and its X axis along the line;
    /// parallel to a world plane where one holds the line.</summary>
    public bool TryGetPlane(out Plane plane)
    {
      plane = Plane.Unset;
      if (!IsValid) return false;
      var x = Direction; x.Unitize();
      var y = Math.Abs(x * Vector3d.ZAxis) < 1.0 - RhinoMath.SqrtEpsilon ? Vector3d.CrossProduct(Vector3d.ZAxis, x) : Vector3d.CrossProduct(x, Vector3d.YAxis);
      plane = new Plane(m_from, x, y);
      return plane.IsValid;
    }

    /// <summary>The least-squares line through the points, spanning their projections on it.</summary>
    public static bool TryFitLineToPoints(System.Collections.Generic.IEnumerable<Point3d> points, out Line fitLine)
    {
      fitLine = Unset;
      if (points == null) return false;
      var list = new System.Collections.Generic.List<Point3d>(points);
      if (list.Count < 2) return false;
      var c = Point3d.Origin;
      foreach (var p in list) c += p;
      c /= list.Count;
      double xx = 0, xy = 0, xz = 0, yy = 0, yz = 0, zz = 0;
      var far = Vector3d.Zero;
      foreach (var p in list)
      {
        var d = p - c;
        xx += d.X * d.X; xy += d.X * d.Y; xz += d.X * d.Z; yy += d.Y * d.Y; yz += d.Y * d.Z; zz += d.Z * d.Z;
        if (d.Length > far.Length) far = d;
      }
      if (far.Length <= RhinoMath.ZeroTolerance) return false;
      // The main axis of the points' spread, by power iteration from the farthest point.
      var v = far; v.Unitize();
      for (int i = 0; i < 100; i++)
      {
        var w = new Vector3d(xx * v.X + xy * v.Y + xz * v.Z, xy * v.X + yy * v.Y + yz * v.Z, xz * v.X + yz * v.Y + zz * v.Z);
        if (!w.Unitize()) return false;
        v = w;
      }
      double t0 = double.MaxValue, t1 = double.MinValue;
      foreach (var p in list) { var t = (p - c) * v; t0 = Math.Min(t0, t); t1 = Math.Max(t1, t); }
      fitLine = new Line(c + v * t0, c + v * t1);
      return fitLine.IsValid;
    }
  }
}
