// Stand-in for the host's viewport control: an Eto control holding a viewport of its own (nothing is drawn).
using Eto.Forms;
using Rhino.Display;

namespace Rhino.UI.Controls
{
  public class ViewportControl : Panel
  {
    public ViewportControl() : this("Perspective") { }
    /// <summary>A control whose viewport (looking down on the world XY plane) has the name.</summary>
    public ViewportControl(string viewportName)
    {
      Viewport = new RhinoViewport { Name = viewportName };
    }
    public RhinoViewport Viewport { get; }
  }
}
