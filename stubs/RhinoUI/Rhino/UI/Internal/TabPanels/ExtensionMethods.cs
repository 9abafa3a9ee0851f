// Stand-in for the host's window helpers: keeping a window on screen.
using System;
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels
{
  public static class ExtensionMethods
  {
    public static Eto.Drawing.Point ToEtoPoint(Eto.Drawing.PointF point) { return Eto.Drawing.Point.Round(point); }
    /// <summary>Moves a window that starts off the top or left of the screen back onto it.</summary>
    public static void ForceOnScreen(this Window window)
    {
      var location = window.Location;
      if (location.X < 0 || location.Y < 0)
        window.Location = new Eto.Drawing.Point(Math.Max(0, location.X), Math.Max(0, location.Y));
    }
  }
}
