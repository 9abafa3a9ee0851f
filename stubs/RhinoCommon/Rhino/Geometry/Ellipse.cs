// Stand-in for the host's ellipse: a plane and two radii, real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Ellipse
  {
    Plane m_plane;
    double m_r1, m_r2;

    public Ellipse(Plane plane, double radius1, double radius2) { m_plane = plane; m_r1 = radius1; m_r2 = radius2; }

    public Plane Plane { get { return m_plane; } set { m_plane = value; } }
    public double Radius1 { get { return m_r1; } set { m_r1 = value; } }
    public double Radius2 { get { return m_r2; } set { m_r2 = value; } }
    public bool IsValid => m_plane.IsValid && m_r1 > 0 && m_r2 > 0;
    public Point3d Center => m_plane.Origin;

    public Point3d PointAt(double t) { return m_plane.PointAt(m_r1 * Math.Cos(t), m_r2 * Math.Sin(t)); }

    /// <summary>A closed polyline-like NURBS form sampled around the ellipse.</summary>
    public NurbsCurve ToNurbsCurve()
    {
      var pts = new Polyline();
      const int n = 64;
      for (int i = 0; i <= n; i++) pts.Add(PointAt(2 * Math.PI * i / n));
      var curve = pts.ToNurbsCurve();
      curve.SourceEllipse = this;
      return curve;
    }
  }
}
