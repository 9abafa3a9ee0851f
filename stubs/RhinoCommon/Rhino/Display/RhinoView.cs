// Stand-in for the host's view window: it holds its viewport and draws nothing.
using System;

namespace Rhino.Display
{
  public class RhinoView
  {
    internal RhinoView(RhinoDoc doc, string name)
    {
      Document = doc;
      MainViewport = new RhinoViewport(this, name);
    }
    public RhinoDoc Document { get; }
    public RhinoViewport MainViewport { get; }
    public RhinoViewport ActiveViewport => MainViewport;
    public Guid ActiveViewportID => MainViewport.Id;
    public bool Maximized { get; set; }
    public bool Floating { get; set; }
    public System.Drawing.Rectangle ClientRectangle => new System.Drawing.Rectangle(0, 0, MainViewport.Size.Width, MainViewport.Size.Height);
    public System.Drawing.Rectangle ScreenRectangle => ClientRectangle;
    public void Redraw() { }
    public override string ToString() { return MainViewport.Name; }
  }
}
