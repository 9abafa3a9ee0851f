// Stand-in for the host's cyan/magenta/yellow/key colour (all channels 0 to 1, opaque).
using System;
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// Keeps four ink channels and no alpha, and always converts to an opaque colour. Each channel is
  /// clamped to 0..1 before the formula, so key 1 gives black whatever the inks are.
  /// </summary>
  [Serializable]
  public struct ColorCMYK
  {
    double m_c, m_m, m_y, m_k;

    public ColorCMYK(double cyan, double magenta, double yellow, double key) { m_c = cyan; m_m = magenta; m_y = yellow; m_k = key; }

    public double C { get { return m_c; } set { m_c = value; } }
    public double M { get { return m_m; } set { m_m = value; } }
    public double Y { get { return m_y; } set { m_y = value; } }
    public double K { get { return m_k; } set { m_k = value; } }

    static double Clamp(double v) { return Math.Max(0.0, Math.Min(1.0, v)); }

    /// <summary>Each channel is (1 - ink) * (1 - key).</summary>
    public ColorRGBA ToArgbColor()
    {
      double k = 1.0 - Clamp(m_k);
      return new ColorRGBA((1.0 - Clamp(m_c)) * k, (1.0 - Clamp(m_m)) * k, (1.0 - Clamp(m_y)) * k, 1.0);
    }
    public static implicit operator Color(ColorCMYK cmyk) { return (Color)cmyk.ToArgbColor(); }
  }
}
