// Stand-in for the host's in-place number box: a small borderless window with a text box over a
// spot of a viewport; Enter closes it as accepted, Escape or leaving it as cancelled.
using Eto.Forms;
using Rhino.Display;

namespace Rhino.UI.Controls
{
  public class DoubleClickTextBox : Form
  {
    readonly TextBox m_text_box = new TextBox();

    public DoubleClickTextBox(Window owner, RhinoViewport viewport, System.Drawing.RectangleF screenRectangle)
    {
      Owner = owner;
      Viewport = viewport;
      WindowStyle = WindowStyle.None;
      Location = new Eto.Drawing.Point((int)screenRectangle.X, (int)screenRectangle.Y);
      Content = m_text_box;
      m_text_box.KeyDown += (sender, e) =>
      {
        if (e.Key == Keys.Enter) { ClosedWithEnter = true; Close(); e.Handled = true; }
        else if (e.Key == Keys.Escape) { Close(); e.Handled = true; }
      };
    }

    public DoubleClickTextBox(Window owner, RhinoViewport viewport, Geometry.Point3d worldPoint)
      : this(owner, viewport, ScreenRectangle(viewport, worldPoint)) { }

    static System.Drawing.RectangleF ScreenRectangle(RhinoViewport viewport, Geometry.Point3d worldPoint)
    {
      var p = viewport?.WorldToClient(worldPoint) ?? Geometry.Point2d.Origin;
      return new System.Drawing.RectangleF((float)p.X, (float)p.Y, 80, 20);
    }

    public RhinoViewport Viewport { get; }
    public new string Text { get => m_text_box.Text; set => m_text_box.Text = value; }
    /// <summary>True when Enter closed the box (the text is then meant to be used).</summary>
    public bool ClosedWithEnter { get; private set; }
  }
}
