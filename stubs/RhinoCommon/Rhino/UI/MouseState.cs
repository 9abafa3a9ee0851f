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
    /// <summary>The view of the viewport (the active view when the state names no viewport).</summary>
    public Display.RhinoView View => Viewport?.ParentView ?? RhinoDoc.ActiveDoc?.Views.ActiveView;
    /// <summary>True when the pointer is over the object the state is handed to.</summary>
    public bool IsOver { get; set; }
    /// <summary>True when the mouse is over the model point: the stand-in host has no screen, so when the state says it is over.</summary>
    public bool IsMouseOver(Geometry.Point3d point) { return IsOver; }
  }
}
