// Stand-in for the host's cylinder: a base circle and a height interval, real arithmetic.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Cylinder
  {
    Circle m_circle;
    double m_h0, m_h1;

    public Cylinder(Circle baseCircle) { m_circle = baseCircle; m_h0 = 0; m_h1 = 0; }
    public Cylinder(Circle baseCircle, double height) { m_circle = baseCircle; m_h0 = 0; m_h1 = height; }

    public static Cylinder Unset => new Cylinder(Circle.Unset, RhinoMath.UnsetValue);

    public bool IsValid => m_circle.IsValid && RhinoMath.IsValidDouble(m_h0) && RhinoMath.IsValidDouble(m_h1);
    public bool IsFinite => m_h0 != m_h1;
    public Plane BasePlane { get { return m_circle.Plane; } set { var c = m_circle; c.Plane = value; m_circle = c; } }
    public double Radius { get { return m_circle.Radius; } set { var c = m_circle; c.Radius = value; m_circle = c; } }
    public double Height1 { get { return m_h0; } set { m_h0 = value; } }
    public double Height2 { get { return m_h1; } set { m_h1 = value; } }
    public double TotalHeight => m_h1 - m_h0;
    public Point3d Center => m_circle.Plane.Origin;
    public Vector3d Axis => m_circle.Plane.ZAxis;

    public Circle CircleAt(double linearParameter)
    {
      var c = m_circle;
      var p = c.Plane;
      p.Origin = p.Origin + p.ZAxis * linearParameter;
      c.Plane = p;
      return c;
    }
    public Line LineAt(double angularParameter)
    {
      var p0 = CircleAt(m_h0).PointAt(angularParameter);
      var p1 = CircleAt(m_h1).PointAt(angularParameter);
      return new Line(p0, p1);
    }
    /// <summary>
    /// Always returns null in this stub and ignores both cap flags, unlike RhinoCommon, which
    /// builds a Brep of the cylinder side with the requested caps.
    /// </summary>
    public Brep ToBrep(bool capBottom, bool capTop) { return null; }
    /// <summary>The side as a line turned about the axis.</summary>
    public RevSurface ToRevSurface()
    {
      var p = m_circle.Plane;
      var bottom = p.Origin + p.XAxis * m_circle.Radius + p.ZAxis * m_h0;
      var top = p.Origin + p.XAxis * m_circle.Radius + p.ZAxis * m_h1;
      return RevSurface.Create(new Line(bottom, top), new Line(p.Origin, p.Origin + p.ZAxis), 0, 2 * Math.PI);
    }
    public bool Transform(Transform xform)
    {
      var c = m_circle;
      var onCircle = xform * c.PointAt(0);
      var p = c.Plane;
      var top = xform * (p.Origin + p.ZAxis * m_h1);
      var bottom = xform * (p.Origin + p.ZAxis * m_h0);
      if (!p.Transform(xform)) return false;
      c.Plane = p;
      c.Radius = p.Origin.DistanceTo(onCircle);
      m_circle = c;
      m_h0 = (bottom - p.Origin) * p.ZAxis;
      m_h1 = (top - p.Origin) * p.ZAxis;
      return true;
    }
  }
}
