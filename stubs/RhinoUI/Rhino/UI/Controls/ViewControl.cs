// Stand-in for the host's Eto view control: a perspective viewport of a document, in a control; nothing is drawn.
using Rhino.Display;

namespace Rhino.UI.Controls
{
  public class ViewControl : Eto.Forms.Drawable
  {
    public ViewControl(RhinoDoc doc)
    {
      Document = doc;
      Viewport = new RhinoViewport(null, "Perspective");
    }

    public RhinoDoc Document { get; }

    public RhinoViewport Viewport { get; }

    /// <summary>Redraws the control (the stand-in draws nothing).</summary>
    public void Refresh() { Invalidate(); }
  }
}
