// Stand-in for the host's NURBS curve knot list.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class NurbsCurveKnotList : IEnumerable<double>
  {
    readonly NurbsCurve m_curve;
    internal NurbsCurveKnotList(NurbsCurve curve) { m_curve = curve; }
    public int Count => m_curve.m_knots.Length;
    /// <summary>Clamped uniform knots with the given spacing, for the curve's degree and control point count.</summary>
    public bool CreateUniformKnots(double knotSpacing)
    {
      if (knotSpacing <= 0) return false;
      int degree = m_curve.Degree, cvs = m_curve.Points.Count;
      for (int i = 0; i < Count; i++)
        m_curve.m_knots[i] = knotSpacing * System.Math.Min(System.Math.Max(i - degree + 1, 0), cvs - degree);
      return true;
    }
    public double this[int index] { get { return m_curve.m_knots[index]; } set { m_curve.m_knots[index] = value; } }
    public int KnotMultiplicity(int index)
    {
      int m = 1; double v = m_curve.m_knots[index];
      for (int i = index + 1; i < Count && m_curve.m_knots[i] == v; i++) m++;
      for (int i = index - 1; i >= 0 && m_curve.m_knots[i] == v; i--) m++;
      return m;
    }
    public IEnumerator<double> GetEnumerator() { for (int i = 0; i < Count; i++) yield return m_curve.m_knots[i]; }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
