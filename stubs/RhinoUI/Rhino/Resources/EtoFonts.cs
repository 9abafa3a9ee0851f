// Stand-in for the host's standard Eto fonts.
using Rhino.UI;

namespace Rhino.Resources
{
  public static class EtoFonts
  {
    public static Eto.Drawing.Font NormalFont => Eto.Drawing.SystemFonts.Default();
    public static Eto.Drawing.Font BoldFont => Eto.Drawing.SystemFonts.Bold();
    public static Eto.Drawing.Font NormalBoldFont => Eto.Drawing.SystemFonts.Bold();
    public static Eto.Drawing.Font SmallFont => GetUiFont(Fonts.Style.Normal, Fonts.Size.Small);
    public static Eto.Drawing.Font SmallBoldFont => GetUiFont(Fonts.Style.Bold, Fonts.Size.Small);
    public static Eto.Drawing.Font BoldHeadingFont => GetUiFont(Fonts.Style.Bold, Fonts.Size.Large);
    public static Eto.Drawing.Font HeadingFont => GetUiFont(Fonts.Style.Normal, Fonts.Size.Large);

    /// <summary>The UI font family in the style, in the normal size.</summary>
    public static Eto.Drawing.Font GetUiFont(Fonts.Style style) { return GetUiFont(style, Fonts.Size.Normal); }

    /// <summary>The UI font family in the style and size.</summary>
    public static Eto.Drawing.Font GetUiFont(Fonts.Style style, Fonts.Size size)
    {
      var fontStyle = ((style & Fonts.Style.Bold) != 0 ? Eto.Drawing.FontStyle.Bold : Eto.Drawing.FontStyle.None) | ((style & Fonts.Style.Italic) != 0 ? Eto.Drawing.FontStyle.Italic : Eto.Drawing.FontStyle.None);
      var decoration = ((style & Fonts.Style.Underline) != 0 ? Eto.Drawing.FontDecoration.Underline : Eto.Drawing.FontDecoration.None) | ((style & Fonts.Style.Strikeout) != 0 ? Eto.Drawing.FontDecoration.Strikethrough : Eto.Drawing.FontDecoration.None);
      return new Eto.Drawing.Font(Eto.Drawing.SystemFonts.Default().Family, (float)size, fontStyle, decoration);
    }
  }
}
