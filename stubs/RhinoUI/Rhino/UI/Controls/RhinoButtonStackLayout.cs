// Stand-in for the host's stack layout of buttons.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class RhinoButtonStackLayout : StackLayout
  {
    public RhinoButtonStackLayout(Orientation orientation, RhinoLayout.SpacingType spacing)
    {
      Orientation = orientation;
      Spacing = RhinoLayout.Spacing(spacing).Width;
    }
  }
}
