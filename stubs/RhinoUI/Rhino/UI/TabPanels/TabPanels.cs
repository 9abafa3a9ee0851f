// Stand-in for the host's public container helpers: screen points are the system's own here.
namespace Rhino.UI.TabPanels
{
  public static class TabPanels
  {
    /// <summary>The point in the operating system's screen coordinates; the stand-in's screen has no flipped axis, so the
    /// point is returned as it is.</summary>
    public static Eto.Drawing.PointF ToOSScreenPoint(Eto.Drawing.PointF point) { return point; }
  }
}
