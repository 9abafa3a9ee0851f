// Stand-in for the host's mouse state handed to viewport user-interface objects.
namespace Rhino.UI
{
  public class MouseState
  {
    public MouseState(MouseButton button, System.Drawing.Point viewportPoint, Display.RhinoViewport viewport)
    {
      Button = button; ViewportPoint = viewportPoint; Viewport = viewport;
    }
    public MouseButton Button { get; }
    public System.Drawing.Point ViewportPoint { get; }
    public Display.RhinoViewport Viewport { get; }
  }
}
