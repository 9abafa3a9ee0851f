// Stand-in for the host's viewport mouse event data.
using System.Drawing;

namespace Rhino.UI
{
  public class MouseCallbackEventArgs : System.ComponentModel.CancelEventArgs
  {
    internal MouseCallbackEventArgs(Display.RhinoView view, MouseButton button, Point viewportPoint, bool ctrl, bool shift)
    {
      View = view; MouseButton = button; ViewportPoint = viewportPoint; CtrlKeyDown = ctrl; ShiftKeyDown = shift;
    }
    public Display.RhinoView View { get; }
    public MouseButton MouseButton { get; }
    public System.Windows.Forms.MouseButtons Button
    {
      get
      {
        switch (MouseButton)
        {
          case MouseButton.Left: return System.Windows.Forms.MouseButtons.Left;
          case MouseButton.Right: return System.Windows.Forms.MouseButtons.Right;
          case MouseButton.Middle: return System.Windows.Forms.MouseButtons.Middle;
          default: return System.Windows.Forms.MouseButtons.None;
        }
      }
    }
    public Point ViewportPoint { get; }
    public bool CtrlKeyDown { get; }
    public bool ShiftKeyDown { get; }
  }
}
