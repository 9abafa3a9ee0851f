// Stand-in for the host's property layout: a table of label and control rows.
namespace Rhino.UI.Controls
{
  public class PropertyLayout : Eto.Forms.TableLayout
  {
    /// <summary>Adds a row of a label (an empty cell when null) and the control.</summary>
    public void AddPropertyRow(string label, Eto.Forms.Control control)
    {
      Rows.Add(new Eto.Forms.TableRow(label == null ? new Eto.Forms.TableCell() : new Eto.Forms.TableCell(new Eto.Forms.Label { Text = label }), new Eto.Forms.TableCell(control, true)));
    }
  }
}
