/*
 * Shows a number as a tile whose background colour encodes its magnitude band and whose centred
 * text formats it compactly. ToString has two styles. The long one, used for Message, spells out
 * integers from -12 to 12 and otherwise prints round-trip digits. The short one is drawn on the
 * tile, follows the Grasshopper number format settings and adds an ellipsis when the shown digits
 * do not read back as the value. ToColor maps magnitudes to a palette using the static log10
 * thresholds.
 */
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Rhino.Display;
using System;
using System.Drawing;
using System.Globalization;
using System.Drawing.Text;

namespace IOComponents.ContentViewers
{
  public class GH_NumberPreviewContainer : GH_PreviewContainer
  {
    readonly double m_number;

    /// <summary>
    /// Magnitude thresholds as base-10 exponents: about 9.33 (2^31), 12.64 (2^42), 15.95 (2^53,
    /// beyond which doubles no longer hold every integer), 308.25 (largest double) and 323.31
    /// (smallest denormal). ToColor blends palette entries across these bands, and short-style
    /// ToString switches to E notation past the first.
    /// </summary>
    static readonly double MaxInteger = Math.Log10(Math.Pow(2, 31));
    static readonly double MaxWarning = Math.Log10(Math.Pow(2, 42));
    static readonly double MaxDigits = Math.Log10(Math.Pow(2, 53));
    static readonly double MaxValue = Math.Log10(double.MaxValue);
    static readonly double MaxEpsilon = -Math.Log10(double.Epsilon);

    static readonly NumberFormatInfo NumberFormatInfo = new NumberFormatInfo()
    {
      NumberGroupSeparator = "\u200A",
      NumberDecimalSeparator = "."
    };
    /// <summary>
    /// ToColor picks row 0 for magnitudes below 1e-6 and row 1 for magnitudes above 1, and each row
    /// runs from small to large exponents; the sign of the value itself does not affect the choice.
    /// </summary>
    static readonly Color[][] colors = new[]
    {
      // Negative, Bottom to Top
      new[]
      {
        Color.Black,
        // Blue
        Color.FromArgb(0, 100, 255),
        Color.FromArgb(0, 50, 255),
        Color.FromArgb(100, 0, 255)
      },
      // Positive, Bottom to Top
      new[]
      {
        Color.White,
        Color.FromArgb(255, 155, 45),
        Color.FromArgb(219, 58, 7),
        Color.FromArgb(122, 4, 3)
      }
    };

    public GH_NumberPreviewContainer(IGH_ActiveObject owner, double number) : base(owner)
    {
      m_number = number;
    }

    public override string Message
    {
      get { return ToString(m_number, false); }
    }

    /// <summary>
    /// Checks run in order: named small integers (long style only), mathematical constants,
    /// ±Epsilon, infinities, NaN and the double limits. Any remaining long-style value prints with
    /// "R" round-trip formatting.
    /// </summary>
    internal static string ToString(double value, bool small)
    {
      if (!small)
      {
        // Named specific numbers
        if (value == 0)
          return small ? "0" : "Zero";
        else if (value == -1)
          return small ? "-1" : "Minus One";
        else if (value == 1)
          return small ? "1" : "One";
        else if (value == -2)
          return small ? "-2" : "Minus Two";
        else if (value == 2)
          return small ? "2" : "Two";
        else if (value == -3)
          return small ? "-3" : "Minus Three";
        else if (value == 3)
          return small ? "3" : "Three";
        else if (value == -4)
          return small ? "-4" : "Minus Four";
        else if (value == 4)
          return small ? "4" : "Four";
        else if (value == -5)
          return small ? "-5" : "Minus Five";
        else if (value == 5)
          return small ? "5" : "Five";
        else if (value == -6)
          return small ? "-6" : "Minus Six";
        else if (value == 6)
          return small ? "6" : "Six";
        else if (value == -7)
          return small ? "-7" : "Minus Seven";
        else if (value == 7)
          return small ? "7" : "Seven";
        else if (value == -8)
          return small ? "-8" : "Minus Eight";
        else if (value == 8)
          return small ? "8" : "Eight";
        else if (value == -9)
          return small ? "-9" : "Minus Nine";
        else if (value == 9)
          return small ? "9" : "Nine";
        else if (value == -10)
          return small ? "-10" : "Minus Ten";
        else if (value == 10)
          return small ? "10" : "Ten";
        else if (value == -11)
          return small ? "-11" : "Minus Eleven";
        else if (value == 11)
          return small ? "11" : "Eleven";
        else if (value == -12)
          return small ? "-12" : "Minus Twelve";
        else if (value == 12)
          return small ? "12" : "Twelve";
      }

      if (value == -Math.PI)
        return small ? "-π" : "Minus Pi";
      else if (value == +Math.PI)
        return small ? "π" : "Pi";
      else if (value == -2.0 * Math.PI)
        return small ? "-τ" : "Minus Tau";
      else if (value == +2.0 * Math.PI)
        return small ? "τ" : "Tau";
      else if (value == -0.5 * (1.0 + Math.Sqrt(5)))
        return small ? "-ϕ" : "Minus Phi";
      else if (value == +0.5 * (1.0 + Math.Sqrt(5)))
        return small ? "ϕ" : "Phi";

      else if (value == -double.Epsilon)
        return small ? "-ε" : "Minus Epsilon";
      else if (value == +double.Epsilon)
        return small ? "ε" : "Epsilon";

      if (double.IsNegativeInfinity(value))
        return small ? "-∞" : "Minus Infinity";
      else if (double.IsPositiveInfinity(value))
        return small ? "∞" : "Infinity";

      if (double.IsNaN(value))
        return small ? "NaN" : "Not a Number";

      else if (value == -double.MinValue)
        return small ? "-Min" : "Minus Min Value";
      else if (value == +double.MinValue)
        return small ? "Min" : "Min Value";
      else if (value == -double.MaxValue)
        return small ? "-Max" : "Minus Max Value";
      else if (value == +double.MaxValue)
        return small ? "Max" : "Max Value";

      if (!small)
        return value.ToString("R", NumberFormatInfo);

      // Only the short style reaches this point. With FormatDecimalDigits at 4, the pattern allows
      // four decimals. When multiples of one are formatted, the first decimal is optional and 2
      // prints as "2"; otherwise it is forced and 2 prints as "2.0".
      var intMultipliers = small ? CentralSettings.FormatMultiplesOfOne : true;
      var decimals = small ? (CentralSettings.FormatDecimalDigits - 1) : 15;
      var exponent = small ? (CentralSettings.FormatENotationDigits - 1) : 15;

      var abs = Math.Abs(value);
      var log = Math.Log10(abs);
      // Fixed notation covers zero and magnitudes between 10^-9.33 and 10^9.33: 2e9 stays fixed,
      // while 3e9 and 1e-10 go to E notation.
      if (abs == 0.0 || Math.Abs(log) <= (small ? MaxInteger : MaxDigits))
      {
        var dec = (intMultipliers ? "#" : "0") + new string('#', decimals);
        var str = value.ToString("###,###,###,###,##0." + dec, NumberFormatInfo);
        // Round-trip check: 0.1 + 0.2 printed with four decimals reads back as 0.3, not the stored
        // value, so the text becomes "0.3…".
        if (double.Parse(str, NumberFormatInfo) != value)
          return str + "…";

        return str;
      }

      // E notation with the configured mantissa digits, e.g. 3e9 becomes "3E+9" when multiples of
      // one are formatted.
      var pow = (intMultipliers ? "#" : "0") + new string('#', exponent);
			return value.ToString("0." + pow + "E+0", NumberFormatInfo);
    }
    /// <summary>
    /// Zero and magnitudes from 1e-6 to 1 map to a grey of that brightness, e.g. 0.5 gives mid
    /// grey. Other values are coloured by |log10| within the palette row picked by the sign of the
    /// log.
    /// </summary>
    internal static Color ToColor(double value)
    {
      var abs = Math.Abs(value);
      if (abs == 0.0 || (1e-6 <= abs && abs <= 1.0))
        return Color.FromArgb(new ColorRGBA(abs, abs, abs).ToArgb());

      var log = Math.Log10(abs);
      var sgn = log < 0.0 ? 0 : 1;
      var lgv = Math.Abs(log);

      // Example: 1e10 has lgv 10, inside the 9.33–12.64 band, so it blends from white toward the
      // second positive colour by (10 - 9.33) / 3.31 ≈ 0.2; 1e-7 has lgv 7 and takes the first
      // negative entry, black.
      if (lgv <= MaxInteger)
        return colors[sgn][0];

      if (lgv <= MaxWarning)
        return GH_GraphicsUtil.BlendColour(colors[sgn][0], colors[sgn][1],
          (lgv - MaxInteger) / (MaxWarning - MaxInteger));

      if (lgv <= MaxDigits)
        return GH_GraphicsUtil.BlendColour(colors[sgn][1], colors[sgn][2],
          (lgv - MaxWarning) / (MaxDigits - MaxWarning));

      if (lgv <= MaxValue)
        return GH_GraphicsUtil.BlendColour(colors[sgn][2], colors[sgn][3],
          (lgv - MaxDigits) / (MaxValue - MaxDigits));

      if (lgv <= MaxEpsilon)
        return GH_GraphicsUtil.BlendColour(colors[sgn][3], Color.FromArgb(32, 0, 80),
          (lgv - MaxValue) / (MaxEpsilon - MaxValue));

      // An infinite input of either sign gives an infinite log and takes the last positive colour.
      // NaN fails every comparison above and gets its own colour.
      if (double.IsInfinity(lgv))
        return colors[1][3];

      if (double.IsNaN(lgv))
        return Color.FromArgb(230, 255, 0);

      return Color.Black;
    }

    /// <summary>
    /// Fills the tile with the magnitude colour at the given alpha, then draws the short-style text
    /// centred in a colour that contrasts with it.
    /// </summary>
    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      var color = ToColor(m_number);

      using (var b = new SolidBrush(Color.FromArgb(alpha, color)))
        G.FillRectangle(b, region);

      var text = ToString(m_number, true);
      // The font height is the tile height divided by 3.5. Text that is wider than the tile after
      // 8 pixels of padding gets a proportionally smaller font: with a tile 100 wide, text 120
      // wide counts as 128, so the font shrinks to 100/128 of its size.
      using (var font = GH_FontServer.NewFont(GH_FontServer.StandardBold, region.Height / 3.5f))
      {
        Font scaled = null;
        var size = GH_FontServer.MeasureString(text, font);
        size.Width += 8;
        if (size.Width > region.Width)
          scaled = GH_FontServer.NewFont(font, font.SizeInPoints * region.Width / size.Width);

        // scaled may be null; using accepts that and disposes only a font that was created.
        using (scaled)
        {
          // An unscaled canvas transform gets crisp text, and a zoomed canvas gets smoothed text.
          if (G.Transform.Elements[0].Equals(1.0f))
            G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
          else
            G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;

          using (var fore = new SolidBrush(Color.FromArgb(alpha, GH_GraphicsUtil.ForegroundColour(color, 150))))
            G.DrawString(text, scaled ?? font, fore, region, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));
        }
      }

      return true;
    }
  }
}
