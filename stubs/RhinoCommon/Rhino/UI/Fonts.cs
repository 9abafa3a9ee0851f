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

    public static System.Drawing.Font BoldHeadingFont => new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 12f, System.Drawing.FontStyle.Bold);
  }
}
