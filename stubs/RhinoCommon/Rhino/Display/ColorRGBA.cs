// Stand-in for the host's double-precision RGBA colour (channels 0 to 1).
using System;
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// Holds doubles with no range check. Converting to Color clamps each channel to 0..255 after
  /// rounding. Converting to Color4f narrows to float, so a round trip back may not compare equal.
  /// Equality compares the raw doubles exactly.
  /// </summary>
  [Serializable]
  public struct ColorRGBA : IEquatable<ColorRGBA>
  {
    double m_r, m_g, m_b, m_a;

    public ColorRGBA(double red, double green, double blue) : this(red, green, blue, 1.0) { }
    public ColorRGBA(double red, double green, double blue, double alpha) { m_r = red; m_g = green; m_b = blue; m_a = alpha; }
    public ColorRGBA(ColorRGBA color, double alpha) : this(color.m_r, color.m_g, color.m_b, alpha) { }
    public ColorRGBA(Color color) : this(color.R / 255.0, color.G / 255.0, color.B / 255.0, color.A / 255.0) { }
    public ColorRGBA(int argb) : this(Color.FromArgb(argb)) { }

    public static ColorRGBA Black => new ColorRGBA(0, 0, 0);
    public static ColorRGBA White => new ColorRGBA(1, 1, 1);
    public static ColorRGBA Red => new ColorRGBA(1, 0, 0);
    public static ColorRGBA Green => new ColorRGBA(0, 1, 0);
    public static ColorRGBA Blue => new ColorRGBA(0, 0, 1);

    public double R { get { return m_r; } set { m_r = value; } }
    public double G { get { return m_g; } set { m_g = value; } }
    public double B { get { return m_b; } set { m_b = value; } }
    public double A { get { return m_a; } set { m_a = value; } }

    public static ColorRGBA CreateFromArgb(byte alpha, byte red, byte green, byte blue) { return new ColorRGBA(red / 255.0, green / 255.0, blue / 255.0, alpha / 255.0); }
    public static ColorRGBA CreateFromHSL(ColorHSL hsl) { return hsl.ToArgbColor(); }

    static int Byte(double v) { return Math.Max(0, Math.Min(255, (int)Math.Round(v * 255.0))); }
    public static explicit operator Color(ColorRGBA c) { return Color.FromArgb(Byte(c.m_a), Byte(c.m_r), Byte(c.m_g), Byte(c.m_b)); }
    public static implicit operator ColorRGBA(Color c) { return new ColorRGBA(c); }
    public static implicit operator Color4f(ColorRGBA c) { return new Color4f(c.m_r, c.m_g, c.m_b, c.m_a); }
    public static implicit operator ColorRGBA(Color4f c) { return new ColorRGBA(c.R, c.G, c.B, c.A); }
    public int ToArgb() { return ((Color)this).ToArgb(); }

    public static bool operator ==(ColorRGBA a, ColorRGBA b) { return a.m_r == b.m_r && a.m_g == b.m_g && a.m_b == b.m_b && a.m_a == b.m_a; }
    public static bool operator !=(ColorRGBA a, ColorRGBA b) { return !(a == b); }
    public bool Equals(ColorRGBA other) { return this == other; }
    public override bool Equals(object obj) { return obj is ColorRGBA c && this == c; }
    public override int GetHashCode() { return m_r.GetHashCode() ^ (m_g.GetHashCode() << 2) ^ (m_b.GetHashCode() << 4) ^ (m_a.GetHashCode() << 6); }
    public override string ToString() { return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3}", m_r, m_g, m_b, m_a); }
  }
}
