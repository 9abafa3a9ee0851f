// Stand-in for the host's CIE XYZ colour (all channels 0 to 1, Y = 1 is white, D65 white point).
using System;
using System.Drawing;

namespace Rhino.Display
{
  [Serializable]
  public struct ColorXYZ
  {
    double m_x, m_y, m_z, m_a;

    public ColorXYZ(double x, double y, double z) : this(1.0, x, y, z) { }
    public ColorXYZ(double alpha, double x, double y, double z) { m_a = alpha; m_x = x; m_y = y; m_z = z; }

    public double X { get { return m_x; } set { m_x = value; } }
    public double Y { get { return m_y; } set { m_y = value; } }
    public double Z { get { return m_z; } set { m_z = value; } }
    public double A { get { return m_a; } set { m_a = value; } }

    static double Gamma(double c)
    {
      c = c <= 0.0031308 ? 12.92 * c : 1.055 * Math.Pow(c, 1.0 / 2.4) - 0.055;
      return Math.Max(0.0, Math.Min(1.0, c));
    }

    /// <summary>Converts to sRGB (linear sRGB from the D65 matrix, then the sRGB transfer curve).</summary>
    public ColorRGBA ToArgbColor()
    {
      double r = 3.2404542 * m_x - 1.5371385 * m_y - 0.4985314 * m_z;
      double g = -0.9692660 * m_x + 1.8760108 * m_y + 0.0415560 * m_z;
      double b = 0.0556434 * m_x - 0.2040259 * m_y + 1.0572252 * m_z;
      return new ColorRGBA(Gamma(r), Gamma(g), Gamma(b), Math.Max(0.0, Math.Min(1.0, m_a)));
    }
    public static implicit operator Color(ColorXYZ xyz) { return (Color)xyz.ToArgbColor(); }
  }
}
