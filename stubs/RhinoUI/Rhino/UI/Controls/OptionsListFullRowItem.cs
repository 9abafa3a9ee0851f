// Stand-in for a row of the host's options list that spans the full width, like a section title.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class OptionsListFullRowItem
  {
    public OptionsListFullRowItem(Control control) { Control = control; }

    public Control Control { get; }
    /// <summary>True to draw the grid line out to the end of the row.</summary>
    public bool DrawGridLine { get; set; } = true;
  }
}
