// Stand-in for the host's sum surface: the translation of one curve along another, S(u,v) = A(u) + B(v) - B(start).
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public class SumSurface : Surface
  {
    Curve m_a;
    Curve m_b;

    SumSurface() { }

    public static SumSurface Create(Curve curveA, Curve curveB)
    {
      if (curveA == null || curveB == null) return null;
      return new SumSurface { m_a = (Curve)curveA.Duplicate(), m_b = (Curve)curveB.Duplicate() };
    }

    public override Interval Domain(int direction) { return direction == 0 ? m_a.Domain : m_b.Domain; }
    internal override Point3d Evaluate(double u, double v)
    {
      return m_a.PointAt(u) + (m_b.PointAt(v) - m_b.PointAtStart);
    }
    /// <summary>A one-face brep; breps hold polygon faces, so the face runs through the surface's four corners.</summary>
    public override Brep ToBrep()
    {
      Interval u = Domain(0), v = Domain(1);
      return new Brep(new[] { new[] { Evaluate(u.T0, v.T0), Evaluate(u.T1, v.T0), Evaluate(u.T1, v.T1), Evaluate(u.T0, v.T1) } });
    }
    internal override void ApplyTransform(Transform xform)
    {
      m_a.Transform(xform);
      m_b.Transform(xform);
    }
    internal override GeometryBase DuplicateShallowCopy() { var s = (SumSurface)base.DuplicateShallowCopy(); s.m_a = (Curve)m_a.Duplicate(); s.m_b = (Curve)m_b.Duplicate(); return s; }
  }
}
