// Stand-in for the host's Rhino.UI.Fonts: the fonts the host's dialogs use.
namespace Rhino.UI
{
  public static class Fonts
  {
    public static System.Drawing.Font HeadingFont => new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 12f);
    public static System.Drawing.Font BoldHeadingFont => new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 12f, System.Drawing.FontStyle.Bold);
  }
}
