/*
 * Represents an RGBA color with byte channels that is parsed from, and written as, hex text with
 * an optional leading hash. It serializes as a single primitive string, and reading text that does
 * not parse leaves the color unchanged.
 */
using System;
using System.Globalization;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// An RGBA color of themes and views, written as "#RRGGBBAA".
  /// </summary>
  public struct Color : IEquatable<Color>, ISerializable
  {
    public Color(byte r, byte g, byte b) : this(r, g, b, 255) { }
    public Color(byte r, byte g, byte b, byte a)
    {
      R = r; G = g; B = b; A = a;
    }

    public byte R { get; private set; }
    public byte G { get; private set; }
    public byte B { get; private set; }
    public byte A { get; private set; }

    public static bool TryParse(string text, out Color color)
    {
      color = default;
      if (string.IsNullOrWhiteSpace(text))
        return false;

      // Leading hashes are stripped, so "#FF8000" and "FF8000" both parse; only six or eight hex
      // digits are accepted after trimming.
      text = text.Trim().TrimStart('#');
      if (text.Length != 6 && text.Length != 8)
        return false;
      if (!uint.TryParse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out uint value))
        return false;

      if (text.Length == 6)
        value = (value << 8) | 0xFF;

      // Each channel is taken from the packed value by a shift and a byte cast, highest byte
      // first.
      color = new Color((byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value);
      return true;
    }

    public static bool operator ==(Color left, Color right) => left.Equals(right);
    public static bool operator !=(Color left, Color right) => !left.Equals(right);
    public bool Equals(Color other) => R == other.R && G == other.G && B == other.B && A == other.A;
    public override bool Equals(object obj) => obj is Color c && Equals(c);
    /// <summary>
    /// Packs the four channels into one int, so different colors always have different hashes.
    /// </summary>
    public override int GetHashCode() => (R << 24) | (G << 16) | (B << 8) | A;
    public override string ToString() => $"#{R:X2}{G:X2}{B:X2}{A:X2}";

    public void Read(IReader reader)
    {
      using var text = reader.ToPrimitive<string>();
      // Text that fails to parse leaves the color as it was instead of throwing.
      if (TryParse(text.Read(), out Color color))
        this = color;
    }

    public void Write(IWriter writer)
    {
      using var text = writer.ToPrimitive<string>();
      text.Write(ToString());
    }
  }
}
