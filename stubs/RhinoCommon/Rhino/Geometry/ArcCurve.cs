// Stand-in for the host's arc curve.
using System;

namespace Rhino.Geometry
{
  /// <summary>
  /// Wraps one Arc and maps curve parameters linearly onto the arc's angle domain through the
  /// normalized parameter. Evaluate and Trim use this mapping, so any curve domain works.
  /// </summary>
  [Serializable]
  public class ArcCurve : Curve
  {
    Arc m_arc;
    public ArcCurve() { }
    public ArcCurve(Arc arc) { m_arc = arc; Domain = arc.AngleDomain; }
    public ArcCurve(Circle circle) : this(new Arc(circle, 2 * Math.PI)) { }
    public ArcCurve(ArcCurve other) { m_arc = other.m_arc; Domain = other.Domain; }
    public Arc Arc => m_arc;
    public double Radius => m_arc.Radius;
    public double AngleRadians => m_arc.Angle;
    public double AngleDegrees => m_arc.AngleDegrees;
    public bool IsCompleteCircle => m_arc.IsCircle;
    public override int Degree => 2;
    public override bool IsValid => base.IsValid && m_arc.IsValid;
    internal override Point3d Evaluate(double t) { return m_arc.PointAt(m_arc.AngleDomain.ParameterAt(Domain.NormalizedParameterAt(t))); }
    public override double GetLength() { return m_arc.Length; }
    public override bool IsArc() { return true; }
    public override bool TryGetArc(out Arc arc) { arc = m_arc; return true; }
    /// <summary>The arc between the angles of t0 and t1, kept in those parameters.</summary>
    public override Curve Trim(double t0, double t1)
    {
      var arc = m_arc;
      var a = m_arc.AngleDomain;
      if (!arc.Trim(new Interval(a.ParameterAt(Domain.NormalizedParameterAt(t0)), a.ParameterAt(Domain.NormalizedParameterAt(t1))))) return null;
      return new ArcCurve(arc) { Domain = new Interval(t0, t1) };
    }
    public override bool Reverse() { m_arc.Reverse(); Domain = new Interval(-Domain.T1, -Domain.T0); return true; }
    internal override void ApplyTransform(Transform xform) { m_arc.Transform(xform); }
    internal override GeometryBase DuplicateShallowCopy() { return new ArcCurve(this); }
    public override NurbsCurve ToNurbsCurve() { return NurbsCurve.CreateFromArc(m_arc); }
  }
}
