// Stand-in for the host's standard Eto fonts.
namespace Rhino.UI
{
  public static class EtoFonts
  {
    public static Eto.Drawing.Font NormalFont => Eto.Drawing.SystemFonts.Default();
    public static Eto.Drawing.Font BoldFont => Eto.Drawing.SystemFonts.Bold();
  }
}
