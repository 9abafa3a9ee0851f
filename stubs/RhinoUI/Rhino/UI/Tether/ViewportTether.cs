// Stand-in for the host's tether to a corner of a viewport.
using Eto.Drawing;
using Rhino.Geometry;

namespace Rhino.UI.Tether
{
  public class ViewportTether : Tether
  {
    /// <summary>The corner as a part of the viewport's width and height: (0, 0) top left, (1, 1) bottom right.</summary>
    public ViewportTether(Point2d corner) { Corner = corner; }
    public Point2d Corner { get; }

    /// <summary>Places the form inside the viewport at its corner.</summary>
    public void ComputeTetherPosition(Display.RhinoViewport viewport)
    {
      if (viewport == null) return;
      var size = viewport.Size;
      double x = Corner.X * (size.Width - FormWidth), y = Corner.Y * (size.Height - FormHeight);
      FormLocation = new PointF((float)x, (float)y);
    }
  }
}
