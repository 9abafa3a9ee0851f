// Stand-in for the host's hue/saturation/luminance colour (all channels 0 to 1).
using System;
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// Converts to and from RGBA using the standard hue-sector formulas. When converting back, the
  /// hue wraps into 0..1, so 1.25 acts as 0.25. Zero saturation gives grey at the luminance.
  /// </summary>
  [Serializable]
  public struct ColorHSL
  {
    double m_h, m_s, m_l, m_a;

    public ColorHSL(double hue, double saturation, double luminance) : this(1.0, hue, saturation, luminance) { }
    public ColorHSL(double alpha, double hue, double saturation, double luminance) { m_a = alpha; m_h = hue; m_s = saturation; m_l = luminance; }
    public ColorHSL(Color rgb) : this(CreateFromRGBA(new ColorRGBA(rgb))) { }
    ColorHSL(ColorHSL other) { this = other; }

    public double H { get { return m_h; } set { m_h = value; } }
    public double S { get { return m_s; } set { m_s = value; } }
    public double L { get { return m_l; } set { m_l = value; } }
    public double A { get { return m_a; } set { m_a = value; } }

    public static ColorHSL CreateFromRGBA(ColorRGBA rgba)
    {
      double r = rgba.R, g = rgba.G, b = rgba.B;
      double max = Math.Max(r, Math.Max(g, b)), min = Math.Min(r, Math.Min(g, b));
      double l = 0.5 * (max + min), h = 0, s = 0, d = max - min;
      if (d > 0)
      {
        s = l > 0.5 ? d / (2 - max - min) : d / (max + min);
        if (max == r) h = (g - b) / d + (g < b ? 6 : 0);
        else if (max == g) h = (b - r) / d + 2;
        else h = (r - g) / d + 4;
        h /= 6;
      }
      return new ColorHSL(rgba.A, h, s, l);
    }

    static double HueToRgb(double p, double q, double t)
    {
      if (t < 0) t += 1; if (t > 1) t -= 1;
      if (t < 1.0 / 6) return p + (q - p) * 6 * t;
      if (t < 0.5) return q;
      if (t < 2.0 / 3) return p + (q - p) * (2.0 / 3 - t) * 6;
      return p;
    }
    public ColorRGBA ToArgbColor()
    {
      if (m_s <= 0) return new ColorRGBA(m_l, m_l, m_l, m_a);
      double h = m_h - Math.Floor(m_h);
      double q = m_l < 0.5 ? m_l * (1 + m_s) : m_l + m_s - m_l * m_s, p = 2 * m_l - q;
      return new ColorRGBA(HueToRgb(p, q, h + 1.0 / 3), HueToRgb(p, q, h), HueToRgb(p, q, h - 1.0 / 3), m_a);
    }
    public static implicit operator Color(ColorHSL hsl) { return (Color)hsl.ToArgbColor(); }
  }
}
