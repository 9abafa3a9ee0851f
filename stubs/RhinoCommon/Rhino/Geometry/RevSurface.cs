// Stand-in for the host's surface of revolution: a profile curve turned about an axis through an angle.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class RevSurface : Surface
  {
    Curve m_curve;
    Line m_axis;
    Interval m_angle;

    RevSurface() { }

    /// <summary>u is the angle (radians), v the profile curve's parameter.</summary>
    public static RevSurface Create(Curve revoluteCurve, Line axisOfRevolution, double startAngleRadians, double endAngleRadians)
    {
      if (revoluteCurve == null || !axisOfRevolution.IsValid || axisOfRevolution.Length <= 0 || endAngleRadians <= startAngleRadians) return null;
      return new RevSurface { m_curve = (Curve)revoluteCurve.Duplicate(), m_axis = axisOfRevolution, m_angle = new Interval(startAngleRadians, endAngleRadians) };
    }
    public static RevSurface Create(Curve revoluteCurve, Line axisOfRevolution) { return Create(revoluteCurve, axisOfRevolution, 0, 2 * Math.PI); }
    public static RevSurface Create(Line revoluteLine, Line axisOfRevolution, double startAngleRadians, double endAngleRadians)
    {
      return Create(new LineCurve(revoluteLine), axisOfRevolution, startAngleRadians, endAngleRadians);
    }

    public Curve Curve => (Curve)m_curve.Duplicate();
    public Line Axis => m_axis;
    public Interval Angle => m_angle;
    public override bool IsClosed(int direction) { return direction == 0 ? Math.Abs(m_angle.Length - 2 * Math.PI) <= RhinoMath.ZeroTolerance : m_curve.IsClosed; }
    public override Interval Domain(int direction) { return direction == 0 ? m_angle : m_curve.Domain; }
    internal override Point3d Evaluate(double u, double v)
    {
      var p = m_curve.PointAt(v);
      return Geometry.Transform.Rotation(u, m_axis.Direction, m_axis.From) * p;
    }
    internal override void ApplyTransform(Transform xform)
    {
      m_curve.Transform(xform);
      var a = m_axis; a.Transform(xform); m_axis = a;
    }
    internal override GeometryBase DuplicateShallowCopy() { var s = (RevSurface)base.DuplicateShallowCopy(); s.m_curve = (Curve)m_curve.Duplicate(); return s; }
    /// <summary>
    /// The NURBS form: each control point of the profile's NURBS form turned about the axis as a rational
    /// quadratic arc of a quarter turn or less a span; u runs over the angle's interval (the arcs' ends at
    /// their angles), v is the profile's parameter.
    /// </summary>
    public override NurbsSurface ToNurbsSurface()
    {
      var c = m_curve.ToNurbsCurve();
      if (c == null) return null;
      int spans = Math.Max(1, (int)Math.Ceiling(m_angle.Length / (Math.PI / 2) - 1e-9));
      double step = m_angle.Length / spans, w = Math.Cos(step / 2);
      var s = NurbsSurface.Create(3, true, 3, c.m_order, 2 * spans + 1, c.m_cv.Length);
      s.m_knots_u = new double[2 * spans + 2];
      for (int k = 0; k <= spans; k++) s.m_knots_u[2 * k] = s.m_knots_u[2 * k + 1] = m_angle.T0 + k * step;
      s.m_knots_v = (double[])c.m_knots.Clone();
      var axis = m_axis.Direction;
      axis.Unitize();
      for (int j = 0; j < c.m_cv.Length; j++)
      {
        var cv = c.m_cv[j];
        var p = new Point3d(cv.X / cv.W, cv.Y / cv.W, cv.Z / cv.W);
        var o = m_axis.ClosestPoint(p, false);
        Vector3d x = p - o, y = Vector3d.CrossProduct(axis, x);
        for (int i = 0; i <= 2 * spans; i++)
        {
          // the even points lie on the circle, the odd ones where the tangents of their arc's ends meet
          double a = m_angle.T0 + i * step / 2, r = i % 2 == 0 ? 1 : 1 / w;
          s.SetControlPoint(i, j, o + x * (r * Math.Cos(a)) + y * (r * Math.Sin(a)), (i % 2 == 0 ? 1 : w) * cv.W);
        }
      }
      return s;
    }
    /// <summary>
    /// A one-face brep that keeps a copy of the surface (its area, volume and mesh are the surface's); the face polygon runs
    /// round the surface's four sides, curved sides sampled, so a side closed on itself (a seam) is an edge used
    /// twice, a collapsed side (a pole) no edge, and the open sides are naked.
    /// </summary>
    public override Brep ToBrep() { return SidesBrep(this); }
    /// <summary>The brep of any surface made so (a NURBS surface's too), each curved side sampled at n steps.</summary>
    internal static Brep SidesBrep(Surface surface, int n = 1024)
    {
      Interval u = surface.Domain(0), v = surface.Domain(1);
      var loop = new List<Point3d>();
      for (int side = 0; side < 4; side++)
        for (int i = 0; i <= n; i++)
        {
          double t = (double)i / n;
          var p = side == 0 ? surface.Evaluate(u.ParameterAt(t), v.T0) : side == 1 ? surface.Evaluate(u.T1, v.ParameterAt(t)) : side == 2 ? surface.Evaluate(u.ParameterAt(1 - t), v.T1) : surface.Evaluate(u.T0, v.ParameterAt(1 - t));
          int k = loop.Count;
          if (k > 0 && p.EpsilonEquals(loop[k - 1], 1e-9)) continue;
          // a point going on in line with the last two replaces the last (straight sides keep their ends only)
          Vector3d a = k > 1 ? loop[k - 1] - loop[k - 2] : Vector3d.Zero, b = k > 1 ? p - loop[k - 1] : Vector3d.Zero;
          if (a * b > 0 && Vector3d.CrossProduct(a, b).Length <= 1e-9 * a.Length * b.Length) loop[k - 1] = p;
          else loop.Add(p);
        }
      while (loop.Count > 1 && loop[0].EpsilonEquals(loop[loop.Count - 1], 1e-9)) loop.RemoveAt(loop.Count - 1);
      var brep = new Brep(new[] { loop });
      brep.m_face_surfaces[0] = (Surface)surface.Duplicate();
      return brep;
    }
  }
}
