// Stand-in for the host's colour dialog: a colour picker with OK and Cancel; ShowModal answers
// true when closed with OK, and Color holds the colour picked.
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class RhinoColorDialog : Dialog<bool>
  {
    readonly ColorPicker m_picker = new ColorPicker();

    public RhinoColorDialog()
    {
      var ok = new Button { Text = "OK" };
      var cancel = new Button { Text = "Cancel" };
      ok.Click += (s, e) => Close(true);
      cancel.Click += (s, e) => Close(false);
      DefaultButton = ok;
      AbortButton = cancel;
      Content = new TableLayout { Spacing = new Eto.Drawing.Size(4, 4), Rows = { m_picker, new TableLayout(new TableRow(null, ok, cancel)) } };
    }

    public Eto.Drawing.Color Color
    {
      get { return m_picker.Value; }
      set { m_picker.Value = value; }
    }

    /// <summary>The named colours offered beside the picker.</summary>
    public Controls.ColorList ColorList { get; set; }
  }
}
