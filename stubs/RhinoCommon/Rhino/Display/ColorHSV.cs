// Stand-in for the host's hue/saturation/value colour (all channels 0 to 1).
using System;
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// Converts to and from RGBA by six hue sectors. The hue wraps into 0..1, and black gets
  /// saturation 0 to avoid dividing by zero. Alpha passes through unchanged.
  /// </summary>
  [Serializable]
  public struct ColorHSV
  {
    double m_h, m_s, m_v, m_a;

    public ColorHSV(double hue, double saturation, double value) : this(1.0, hue, saturation, value) { }
    public ColorHSV(double alpha, double hue, double saturation, double value) { m_a = alpha; m_h = hue; m_s = saturation; m_v = value; }
    public ColorHSV(Color rgb) { this = CreateFromRGBA(new ColorRGBA(rgb)); }

    public double H { get { return m_h; } set { m_h = value; } }
    public double S { get { return m_s; } set { m_s = value; } }
    public double V { get { return m_v; } set { m_v = value; } }
    public double A { get { return m_a; } set { m_a = value; } }

    public static ColorHSV CreateFromRGBA(ColorRGBA rgba)
    {
      double r = rgba.R, g = rgba.G, b = rgba.B;
      double max = Math.Max(r, Math.Max(g, b)), min = Math.Min(r, Math.Min(g, b)), d = max - min, h = 0;
      if (d > 0)
      {
        if (max == r) h = (g - b) / d + (g < b ? 6 : 0);
        else if (max == g) h = (b - r) / d + 2;
        else h = (r - g) / d + 4;
        h /= 6;
      }
      return new ColorHSV(rgba.A, h, max == 0 ? 0 : d / max, max);
    }
    public ColorRGBA ToArgbColor()
    {
      double h = (m_h - Math.Floor(m_h)) * 6, c = m_v * m_s, x = c * (1 - Math.Abs(h % 2 - 1)), m = m_v - c;
      double r, g, b;
      if (h < 1) { r = c; g = x; b = 0; } else if (h < 2) { r = x; g = c; b = 0; } else if (h < 3) { r = 0; g = c; b = x; }
      else if (h < 4) { r = 0; g = x; b = c; } else if (h < 5) { r = x; g = 0; b = c; } else { r = c; g = 0; b = x; }
      return new ColorRGBA(r + m, g + m, b + m, m_a);
    }
    public static implicit operator Color(ColorHSV hsv) { return (Color)hsv.ToArgbColor(); }
  }
}
