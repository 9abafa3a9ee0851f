// Stand-in for the host's Eto helpers: the host's window style (nothing to draw here).
namespace Rhino.UI
{
  public static class RhinoEtoExtensions
  {
    public static void UseRhinoStyle(this Eto.Forms.Window window) { if (window != null) window.Style = "RhinoStyle"; }
    public static void UseRhinoStyle(this Eto.Forms.Panel panel) { if (panel != null) panel.Style = "RhinoStyle"; }
    /// <summary>Keeps the grid from scrolling sideways: its columns fill its width (nothing to draw here).</summary>
    public static void DisableHorizontalScrollbar(this Eto.Forms.Grid grid) { }
    public static Eto.Drawing.Point ToEtoPoint(this Eto.Drawing.PointF point) { return Eto.Drawing.Point.Round(point); }
  }
}
