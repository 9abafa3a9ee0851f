// Stand-in for the host's table layout indented from its parent by the spacing of the kind.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class RhinoIndentedTableLayout : TableLayout
  {
    public RhinoIndentedTableLayout(RhinoLayout.SpacingType indent)
    {
      Padding = new Eto.Drawing.Padding(RhinoLayout.Spacing(indent).Width, 0, 0, 0);
    }
  }
}
