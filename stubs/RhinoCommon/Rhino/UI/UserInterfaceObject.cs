// Stand-in for the host's viewport user-interface object: placed at a model point, sized in pixels,
// told of mouse events over it. The stand-in host draws nothing.
namespace Rhino.UI
{
  public abstract class UserInterfaceObject
  {
    protected UserInterfaceObject() { }
    /// <summary>An object at the offset, in pixels, of the given size.</summary>
    protected UserInterfaceObject(System.Drawing.PointF location, System.Drawing.Size size) { Location = location; Size = size; }
    public System.Drawing.Size Size { get; set; } = new System.Drawing.Size(16, 16);
    /// <summary>The SVG text of the object's picture.</summary>
    public string Svg { get; private set; }
    public void SetSvg(string svg) { Svg = svg; }
    /// <summary>Makes the object follow the model point.</summary>
    protected void Track3dPoint(Geometry.Point3d point) { TrackingPoint = point; }
    public ControlHorizontalAlignment HorizontalAlignment { get; set; } = ControlHorizontalAlignment.Center;
    public ControlVerticalAlignment VerticalAlignment { get; set; } = ControlVerticalAlignment.Center;
    /// <summary>The model point the object follows; null for none.</summary>
    public Geometry.Point3d? TrackingPoint { get; set; }
    /// <summary>The offset, in pixels, of the object from its tracking point (or from the alignment corner).</summary>
    public System.Drawing.PointF Location { get; set; }
    /// <summary>True to show the object only in the active view.</summary>
    public bool BoundToActiveView { get; set; }
    public bool Visible { get; set; } = true;
    public bool Enabled { get; set; } = true;
    protected virtual void OnMouseEnter(MouseState args) { }
    protected virtual void OnMouseLeave(MouseState args) { }
    protected virtual void OnMouseDown(MouseState args) { }
    protected virtual void OnMouseUp(MouseState args) { }
    protected virtual void OnMouseMove(MouseState args) { }
    protected virtual void OnMouseClick(MouseState args) { }
    protected virtual void OnMouseDoubleClick(MouseState args) { }
    /// <summary>Called when the views draw; the stand-in host draws nothing itself.</summary>
    protected virtual void OnDraw(Display.DrawEventArgs args) { }
    /// <summary>True when the mouse is over the object: the stand-in host has no screen, so only when the state says so.</summary>
    protected virtual bool IsMouseOver(MouseState args) { return args != null && args.IsOver; }

    static readonly System.Collections.Generic.List<UserInterfaceObject> s_registered = new System.Collections.Generic.List<UserInterfaceObject>();
    /// <summary>The objects registered for every document.</summary>
    public static UserInterfaceObject[] RegisteredObjects => s_registered.ToArray();
    public bool IsRegistered => s_registered.Contains(this);
    /// <summary>Shows the object in the views of every document.</summary>
    public void RegisterForAllDocuments() { if (!s_registered.Contains(this)) s_registered.Add(this); }
    public void Unregister() { s_registered.Remove(this); }

    /// <summary>The object's rectangle in the view's client coordinates: its size at its offset from the projected tracking point.</summary>
    public System.Drawing.RectangleF ComputedRectangle(Display.RhinoView view, bool screenCoordinates)
    {
      var origin = System.Drawing.PointF.Empty;
      if (view != null && TrackingPoint.HasValue && TrackingPoint.Value.IsValid)
      {
        var p = view.ActiveViewport.WorldToClient(TrackingPoint.Value);
        origin = new System.Drawing.PointF((float)p.X, (float)p.Y);
      }
      return new System.Drawing.RectangleF(origin.X + Location.X, origin.Y + Location.Y, Size.Width, Size.Height);
    }
    /// <summary>Lets the object draw (for the host's draw pass).</summary>
    public void PerformDraw(Display.DrawEventArgs args) { if (Visible) OnDraw(args); }
    /// <summary>Runs a double click on the object.</summary>
    public void PerformDoubleClick(MouseState state) { OnMouseDoubleClick(state); }
    /// <summary>Runs a click on the object: the press and the release with the button.</summary>
    public void PerformClick(MouseButton button)
    {
      var state = new MouseState(button, System.Drawing.Point.Empty, null) { IsOver = true };
      OnMouseEnter(state); OnMouseDown(state); OnMouseUp(state); OnMouseClick(state); OnMouseLeave(state);
    }
  }
}
