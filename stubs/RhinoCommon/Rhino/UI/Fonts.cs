// Stand-in for the host's Rhino.UI.Fonts: the fonts the host's dialogs use.
namespace Rhino.UI
{
  public static class Fonts
  {
    public static System.Drawing.Font HeadingFont => new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 12f);
    /// <summary>Font styles the host's UI fonts combine.</summary>
    [System.Flags]
    public enum Style { None = 0, Normal = None, Bold = 1, Italic = 2, Underline = 4, Strikeout = 8, Everything = Bold | Italic | Underline | Strikeout }

    /// <summary>The host's UI font sizes, each its size in points.</summary>
    public enum Size { Small = 8, Normal = 9, Large = 12, Subtitle = 14, ExtraLarge = 18, Huge = 24 }

    /// <summary>The UI font (the sans-serif family) in the style and size.</summary>
    public static System.Drawing.Font GetUiFont(Style style, Size size)
    {
      var fontStyle = ((style & Style.Bold) != 0 ? System.Drawing.FontStyle.Bold : 0) | ((style & Style.Italic) != 0 ? System.Drawing.FontStyle.Italic : 0)
        | ((style & Style.Underline) != 0 ? System.Drawing.FontStyle.Underline : 0) | ((style & Style.Strikeout) != 0 ? System.Drawing.FontStyle.Strikeout : 0);
      return new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, (float)size, fontStyle);
    }
    public static System.Drawing.Font GetUiFont(Style style) { return GetUiFont(style, Size.Normal); }

    public static System.Drawing.Font BoldHeadingFont => new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 12f, System.Drawing.FontStyle.Bold);
  }
}
