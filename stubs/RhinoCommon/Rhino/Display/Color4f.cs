// Stand-in for the host's single-precision RGBA colour (channels 0 to 1).
using System;
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// Holds four floats with no range check, so values outside 0 to 1 pass through. Only
  /// AsSystemColor clamps each channel to 0..255 after rounding: red 1.2 gives 255 and red -0.1
  /// gives 0. Equality compares the raw floats exactly.
  /// </summary>
  [Serializable]
  public struct Color4f : IEquatable<Color4f>
  {
    float m_r, m_g, m_b, m_a;

    public Color4f(float red, float green, float blue, float alpha) { m_r = red; m_g = green; m_b = blue; m_a = alpha; }
    public Color4f(double red, double green, double blue, double alpha) : this((float)red, (float)green, (float)blue, (float)alpha) { }
    public Color4f(Color color) : this(color.R / 255f, color.G / 255f, color.B / 255f, color.A / 255f) { }
    public Color4f(int argb) : this(Color.FromArgb(argb)) { }
    public Color4f(Color4f color) : this(color.m_r, color.m_g, color.m_b, color.m_a) { }

    public static Color4f Empty => new Color4f(0f, 0f, 0f, 0f);
    public static Color4f Black => new Color4f(0f, 0f, 0f, 1f);
    public static Color4f White => new Color4f(1f, 1f, 1f, 1f);

    public float R => m_r;
    public float G => m_g;
    public float B => m_b;
    public float A => m_a;
    /// <summary>Luminance (Rec. 601 weights).</summary>
    public float L => 0.299f * m_r + 0.587f * m_g + 0.114f * m_b;

    static int Byte(float v) { return Math.Max(0, Math.Min(255, (int)Math.Round(v * 255.0))); }
    public Color AsSystemColor() { return Color.FromArgb(Byte(m_a), Byte(m_r), Byte(m_g), Byte(m_b)); }
    public static Color4f FromArgb(float a, float r, float g, float b) { return new Color4f(r, g, b, a); }
    public static Color4f FromArgb(float a, Color4f color) { return new Color4f(color.m_r, color.m_g, color.m_b, a); }
    public static Color4f ApplyGamma(Color4f col, float gamma)
    {
      return new Color4f((float)Math.Pow(col.m_r, gamma), (float)Math.Pow(col.m_g, gamma), (float)Math.Pow(col.m_b, gamma), col.m_a);
    }
    public Color4f BlendTo(float t, Color4f col)
    {
      return new Color4f(m_r + (col.m_r - m_r) * t, m_g + (col.m_g - m_g) * t, m_b + (col.m_b - m_b) * t, m_a + (col.m_a - m_a) * t);
    }

    public static bool operator ==(Color4f a, Color4f b) { return a.m_r == b.m_r && a.m_g == b.m_g && a.m_b == b.m_b && a.m_a == b.m_a; }
    public static bool operator !=(Color4f a, Color4f b) { return !(a == b); }
    public bool Equals(Color4f other) { return this == other; }
    public override bool Equals(object obj) { return obj is Color4f c && this == c; }
    public override int GetHashCode() { return m_r.GetHashCode() ^ (m_g.GetHashCode() << 2) ^ (m_b.GetHashCode() << 4) ^ (m_a.GetHashCode() << 6); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3}", m_r, m_g, m_b, m_a); }
  }
}
