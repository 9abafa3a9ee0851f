// Stand-in for the host's table layout nested in a dialog layout: no padding, the host's spacing of the kind.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class RhinoNestedTableLayout : TableLayout
  {
    public RhinoNestedTableLayout(RhinoLayout.SpacingType spacing)
    {
      Padding = 0;
      Spacing = RhinoLayout.Spacing(spacing);
    }

    /// <summary>One row holding the cells (a null cell takes the spare width).</summary>
    public RhinoNestedTableLayout(RhinoLayout.SpacingType spacing, params TableCell[] cells) : this(spacing)
    {
      Rows.Add(new TableRow(cells));
    }

    public RhinoNestedTableLayout(RhinoLayout.SpacingType spacing, params TableRow[] rows) : this(spacing)
    {
      foreach (var row in rows)
        Rows.Add(row);
    }
  }
}
