// Stand-in for the host's CIE L*a*b* colour (all channels 0 to 1: L maps to L* 0..100, A and B map to a*, b* -128..128 with 0.5 neutral).
using System;
using System.Drawing;

namespace Rhino.Display
{
  [Serializable]
  public struct ColorLAB
  {
    double m_l, m_a, m_b, m_alpha;

    public ColorLAB(double lightness, double a, double b) : this(1.0, lightness, a, b) { }
    public ColorLAB(double alpha, double lightness, double a, double b) { m_alpha = alpha; m_l = lightness; m_a = a; m_b = b; }

    public double L { get { return m_l; } set { m_l = value; } }
    public double A { get { return m_a; } set { m_a = value; } }
    public double B { get { return m_b; } set { m_b = value; } }
    public double Alpha { get { return m_alpha; } set { m_alpha = value; } }

    static double Finv(double t)
    {
      const double d = 6.0 / 29.0;
      return t > d ? t * t * t : 3 * d * d * (t - 4.0 / 29.0);
    }

    /// <summary>Converts to CIE XYZ (D65 white point).</summary>
    public ColorXYZ ToXYZ()
    {
      double l = 100.0 * m_l, a = 256.0 * (m_a - 0.5), b = 256.0 * (m_b - 0.5);
      double fy = (l + 16.0) / 116.0, fx = fy + a / 500.0, fz = fy - b / 200.0;
      return new ColorXYZ(m_alpha, 0.95047 * Finv(fx), 1.0 * Finv(fy), 1.08883 * Finv(fz));
    }
    public ColorRGBA ToArgbColor() { return ToXYZ().ToArgbColor(); }
    public static implicit operator Color(ColorLAB lab) { return (Color)lab.ToArgbColor(); }
  }
}
