// Stand-in for the host's viewport user-interface object: placed at a model point, sized in pixels,
// told of mouse events over it. The stand-in host draws nothing.
namespace Rhino.UI
{
  public abstract class UserInterfaceObject
  {
    public System.Drawing.Size Size { get; set; } = new System.Drawing.Size(16, 16);
    public ControlHorizontalAlignment HorizontalAlignment { get; set; } = ControlHorizontalAlignment.Center;
    public ControlVerticalAlignment VerticalAlignment { get; set; } = ControlVerticalAlignment.Center;
    /// <summary>The model point the object follows.</summary>
    public Geometry.Point3d TrackingPoint { get; set; } = Geometry.Point3d.Unset;
    public bool Visible { get; set; } = true;
    public bool Enabled { get; set; } = true;
    protected virtual void OnMouseEnter(MouseState args) { }
    protected virtual void OnMouseLeave(MouseState args) { }
    protected virtual void OnMouseDown(MouseState args) { }
    protected virtual void OnMouseUp(MouseState args) { }
    protected virtual void OnMouseMove(MouseState args) { }
    /// <summary>Runs a click on the object: the press and the release with the button.</summary>
    public void PerformClick(MouseButton button)
    {
      var state = new MouseState(button, System.Drawing.Point.Empty, null);
      OnMouseEnter(state); OnMouseDown(state); OnMouseUp(state); OnMouseLeave(state);
    }
  }
}
