// Stand-in for the host's CIE LCH colour, the polar form of L*a*b* (all channels 0 to 1: C maps to chroma 0..128, H to the hue angle 0..360 degrees).
using System;
using System.Drawing;

namespace Rhino.Display
{
  [Serializable]
  public struct ColorLCH
  {
    double m_l, m_c, m_h, m_a;

    public ColorLCH(double lightness, double chroma, double hue) : this(1.0, lightness, chroma, hue) { }
    public ColorLCH(double alpha, double lightness, double chroma, double hue) { m_a = alpha; m_l = lightness; m_c = chroma; m_h = hue; }

    public double L { get { return m_l; } set { m_l = value; } }
    public double C { get { return m_c; } set { m_c = value; } }
    public double H { get { return m_h; } set { m_h = value; } }
    public double A { get { return m_a; } set { m_a = value; } }

    /// <summary>Converts to L*a*b* (a* = C cos h, b* = C sin h).</summary>
    public ColorLAB ToLAB()
    {
      double chroma = 128.0 * m_c, angle = 2.0 * Math.PI * m_h;
      return new ColorLAB(m_a, m_l, 0.5 + chroma * Math.Cos(angle) / 256.0, 0.5 + chroma * Math.Sin(angle) / 256.0);
    }
    public ColorRGBA ToArgbColor() { return ToLAB().ToArgbColor(); }
    public static implicit operator Color(ColorLCH lch) { return (Color)lch.ToArgbColor(); }
  }
}
