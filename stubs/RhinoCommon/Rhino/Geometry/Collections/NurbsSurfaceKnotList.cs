// Stand-in for the host's knot list of a NURBS surface in one direction.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class NurbsSurfaceKnotList : IEnumerable<double>
  {
    readonly NurbsSurface m_surface;
    readonly int m_direction;
    internal NurbsSurfaceKnotList(NurbsSurface surface, int direction) { m_surface = surface; m_direction = direction; }
    double[] Knots => m_direction == 0 ? m_surface.m_knots_u : m_surface.m_knots_v;
    public int Count => Knots.Length;
    public double this[int index] { get { return Knots[index]; } set { Knots[index] = value; } }
    /// <summary>How many knots (at this one included) share the knot's value.</summary>
    public int KnotMultiplicity(int index)
    {
      var k = Knots; int m = 1; double v = k[index];
      for (int i = index + 1; i < k.Length && k[i] == v; i++) m++;
      for (int i = index - 1; i >= 0 && k[i] == v; i--) m++;
      return m;
    }
    public IEnumerator<double> GetEnumerator() { return ((IEnumerable<double>)Knots).GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
