// Stand-in for the host's plane surface: a plane with u and v extents.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class PlaneSurface : Surface
  {
    Plane m_plane;
    Interval m_x, m_y;

    public PlaneSurface() { m_plane = Plane.WorldXY; m_x = new Interval(0, 1); m_y = new Interval(0, 1); }
    public PlaneSurface(Plane plane, Interval xExtents, Interval yExtents) { m_plane = plane; m_x = xExtents; m_y = yExtents; }
    /// <summary>A unit square of the plane (extents 0 to 1 along its axes).</summary>
    public PlaneSurface(Plane plane) : this(plane, new Interval(0, 1), new Interval(0, 1)) { }

    /// <summary>A plane surface through the plane's origin covering the box's projection onto the plane.</summary>
    public static PlaneSurface CreateThroughBox(Plane plane, BoundingBox box)
    {
      if (!plane.IsValid || !box.IsValid) return null;
      double x0 = double.MaxValue, x1 = double.MinValue, y0 = double.MaxValue, y1 = double.MinValue;
      foreach (var c in box.GetCorners())
      {
        plane.ClosestParameter(c, out double s, out double t);
        x0 = Math.Min(x0, s); x1 = Math.Max(x1, s); y0 = Math.Min(y0, t); y1 = Math.Max(y1, t);
      }
      return new PlaneSurface(plane, new Interval(x0, x1), new Interval(y0, y1));
    }
    public static PlaneSurface CreateThroughBox(Line lineInPlane, Vector3d vectorInPlane, BoundingBox box)
    {
      var plane = new Plane(lineInPlane.From, lineInPlane.Direction, vectorInPlane);
      return CreateThroughBox(plane, box);
    }

    public Plane Plane => m_plane;
    /// <summary>The extents along the plane's X (0) or Y (1) axis.</summary>
    public Interval GetExtents(int direction) { return direction == 0 ? m_x : m_y; }
    Interval? m_du, m_dv; // parameter intervals when set apart from the extents
    public override Interval Domain(int direction) { return direction == 0 ? (m_du ?? m_x) : (m_dv ?? m_y); }
    public override bool SetDomain(int direction, Interval domain)
    {
      if (!domain.IsIncreasing) return false;
      if (direction == 0) m_du = domain; else m_dv = domain;
      return true;
    }
    internal override Point3d Evaluate(double u, double v)
    {
      double x = m_du.HasValue ? m_x.ParameterAt(m_du.Value.NormalizedParameterAt(u)) : u;
      double y = m_dv.HasValue ? m_y.ParameterAt(m_dv.Value.NormalizedParameterAt(v)) : v;
      return m_plane.PointAt(x, y);
    }
    public override Vector3d NormalAt(double u, double v) { return m_plane.ZAxis; }
    /// <summary>Turns the plane's axis of the direction over, with its extents and domain negated: the same rectangle, the normal reversed.</summary>
    internal override bool ReverseDirection(int direction)
    {
      if (direction == 0)
      {
        m_plane = new Plane(m_plane.Origin, -m_plane.XAxis, m_plane.YAxis);
        m_x = new Interval(-m_x.T1, -m_x.T0);
        if (m_du.HasValue) m_du = new Interval(-m_du.Value.T1, -m_du.Value.T0);
      }
      else
      {
        m_plane = new Plane(m_plane.Origin, m_plane.XAxis, -m_plane.YAxis);
        m_y = new Interval(-m_y.T1, -m_y.T0);
        if (m_dv.HasValue) m_dv = new Interval(-m_dv.Value.T1, -m_dv.Value.T0);
      }
      return true;
    }
    public override bool TryGetPlane(out Plane plane, double tolerance) { plane = m_plane; return m_plane.IsValid; }
    internal override IEnumerable<Point3d> DefiningPoints()
    {
      yield return m_plane.PointAt(m_x.T0, m_y.T0); yield return m_plane.PointAt(m_x.T1, m_y.T0);
      yield return m_plane.PointAt(m_x.T1, m_y.T1); yield return m_plane.PointAt(m_x.T0, m_y.T1);
    }
    internal override void ApplyTransform(Transform xform)
    {
      var c0 = xform * m_plane.PointAt(m_x.T0, m_y.T0);
      var cx = xform * m_plane.PointAt(m_x.T1, m_y.T0);
      var cy = xform * m_plane.PointAt(m_x.T0, m_y.T1);
      var p = m_plane; p.Transform(xform);
      p.ClosestParameter(c0, out double u0, out double v0);
      p.ClosestParameter(cx, out double u1, out _);
      p.ClosestParameter(cy, out _, out double v1);
      m_plane = p; m_x = new Interval(u0, u1); m_y = new Interval(v0, v1);
    }
    /// <summary>The bilinear NURBS patch over the rectangle, with the same parameter intervals.</summary>
    public override NurbsSurface ToNurbsSurface()
    {
      var n = NurbsSurface.Create(3, false, 2, 2, 2, 2);
      n.SetControlPoint(0, 0, m_plane.PointAt(m_x.T0, m_y.T0), 1); n.SetControlPoint(1, 0, m_plane.PointAt(m_x.T1, m_y.T0), 1);
      n.SetControlPoint(0, 1, m_plane.PointAt(m_x.T0, m_y.T1), 1); n.SetControlPoint(1, 1, m_plane.PointAt(m_x.T1, m_y.T1), 1);
      n.SetDomain(0, Domain(0)); n.SetDomain(1, Domain(1));
      return n;
    }
    public override Brep ToBrep()
    {
      return new Brep(new[] { new[] { m_plane.PointAt(m_x.T0, m_y.T0), m_plane.PointAt(m_x.T1, m_y.T0), m_plane.PointAt(m_x.T1, m_y.T1), m_plane.PointAt(m_x.T0, m_y.T1) } });
    }
  }
}
