// Stand-in for the host's two-column label/control grid.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class ControlGridLayout : TableLayout
  {
    public ControlGridLayout() { Spacing = new Eto.Drawing.Size(4, 4); }
    public void AddRow(string label, Control control) { Rows.Add(new TableRow(new Label { Text = label }, control)); }
    public void AddRow(Control label, Control control) { Rows.Add(new TableRow(label, control)); }
  }
}
