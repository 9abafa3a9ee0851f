// Stand-in for the host's oriented box value type: real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Box
  {
    Plane m_plane;
    Interval m_dx, m_dy, m_dz;
    public Box(BoundingBox bbox)
    {
      m_plane = Plane.WorldXY;
      m_dx = new Interval(bbox.Min.X, bbox.Max.X); m_dy = new Interval(bbox.Min.Y, bbox.Max.Y); m_dz = new Interval(bbox.Min.Z, bbox.Max.Z);
    }
    /// <summary>A box from a bounding box given in the coordinates of the plane.</summary>
    public Box(Plane basePlane, BoundingBox box) { m_plane = basePlane; m_dx = new Interval(box.Min.X, box.Max.X); m_dy = new Interval(box.Min.Y, box.Max.Y); m_dz = new Interval(box.Min.Z, box.Max.Z); }
    public Box(Plane basePlane, Interval xSize, Interval ySize, Interval zSize) { m_plane = basePlane; m_dx = xSize; m_dy = ySize; m_dz = zSize; }
    public Box(Plane basePlane, System.Collections.Generic.IEnumerable<Point3d> points)
    {
      m_plane = basePlane;
      var bb = BoundingBox.Empty;
      foreach (var p in points) { basePlane.ClosestParameter(p, out double s, out double t); bb.Union(new Point3d(s, t, basePlane.DistanceTo(p))); }
      m_dx = new Interval(bb.Min.X, bb.Max.X); m_dy = new Interval(bb.Min.Y, bb.Max.Y); m_dz = new Interval(bb.Min.Z, bb.Max.Z);
    }
    public static Box Empty => new Box(Plane.WorldXY, new Interval(0, 0), new Interval(0, 0), new Interval(0, 0));
    public static Box Unset => new Box(Plane.Unset, Interval.Unset, Interval.Unset, Interval.Unset);
    public Plane Plane { get { return m_plane; } set { m_plane = value; } }
    public Interval X { get { return m_dx; } set { m_dx = value; } }
    public Interval Y { get { return m_dy; } set { m_dy = value; } }
    public Interval Z { get { return m_dz; } set { m_dz = value; } }
    /// <summary>
    /// This stub counts a box as valid when every interval has nonzero length, so a box with
    /// decreasing intervals passes; RhinoCommon's Box.IsValid requires all three intervals to be
    /// increasing, so such a box is invalid there until MakeValid reorders them.
    /// </summary>
    public bool IsValid => m_plane.IsValid && m_dx.IsValid && m_dy.IsValid && m_dz.IsValid && m_dx.Length != 0 && m_dy.Length != 0 && m_dz.Length != 0;
    public Point3d Center => PointAt(0.5, 0.5, 0.5);
    public double Volume => Math.Abs(m_dx.Length * m_dy.Length * m_dz.Length);
    public double Area => 2 * Math.Abs(m_dx.Length * m_dy.Length) + 2 * Math.Abs(m_dy.Length * m_dz.Length) + 2 * Math.Abs(m_dz.Length * m_dx.Length);
    public Point3d PointAt(double x, double y, double z) { return m_plane.PointAt(m_dx.ParameterAt(x), m_dy.ParameterAt(y), m_dz.ParameterAt(z)); }
    public Point3d[] GetCorners()
    {
      return new[]
      {
        PointAt(0,0,0), PointAt(1,0,0), PointAt(1,1,0), PointAt(0,1,0),
        PointAt(0,0,1), PointAt(1,0,1), PointAt(1,1,1), PointAt(0,1,1)
      };
    }
    public BoundingBox BoundingBox => new BoundingBox(GetCorners());
    public bool Transform(Transform xform)
    {
      var c = GetCorners();
      var o = xform * c[0];
      var x = xform * c[1] - o; var y = xform * c[3] - o; var z = xform * c[4] - o;
      m_plane = new Plane(o, x, y);
      m_dx = new Interval(0, x.Length); m_dy = new Interval(0, y.Length); m_dz = new Interval(0, (z * m_plane.ZAxis));
      return true;
    }
    public Brep ToBrep() { return Brep.CreateFromBox(this); }
    /// <summary>Moves the base plane's origin to the point; the box stays where it is.</summary>
    public bool Contains(Point3d point) { return Contains(point, false); }
    public bool Contains(Point3d point, bool strict)
    {
      m_plane.ClosestParameter(point, out double s, out double t);
      double w = (point - m_plane.Origin) * m_plane.ZAxis;
      Func<Interval, double, bool> inside = (iv, v) => strict ? v > iv.Min && v < iv.Max : v >= iv.Min - RhinoMath.SqrtEpsilon && v <= iv.Max + RhinoMath.SqrtEpsilon;
      return inside(m_dx, s) && inside(m_dy, t) && inside(m_dz, w);
    }
    public void Inflate(double amount) { Inflate(amount, amount, amount); }
    public void Inflate(double xAmount, double yAmount, double zAmount)
    {
      m_dx = new Interval(m_dx.Min - xAmount, m_dx.Max + xAmount); m_dy = new Interval(m_dy.Min - yAmount, m_dy.Max + yAmount); m_dz = new Interval(m_dz.Min - zAmount, m_dz.Max + zAmount);
    }
    /// <summary>Makes the intervals increasing; false when the box stays degenerate.</summary>
    public bool MakeValid()
    {
      m_dx.MakeIncreasing(); m_dy.MakeIncreasing(); m_dz.MakeIncreasing();
      return IsValid;
    }
    public void RepositionBasePlane(Point3d origin)
    {
      m_plane.ClosestParameter(origin, out double s, out double t);
      double w = (origin - m_plane.Origin) * m_plane.ZAxis;
      m_plane.Origin = m_plane.PointAt(s, t, w);
      m_dx = new Interval(m_dx.T0 - s, m_dx.T1 - s); m_dy = new Interval(m_dy.T0 - t, m_dy.T1 - t); m_dz = new Interval(m_dz.T0 - w, m_dz.T1 - w);
    }
  }
}
