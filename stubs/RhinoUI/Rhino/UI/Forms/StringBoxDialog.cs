// Stand-in for the host's dialog that asks for one line of text under a prompt.
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class StringBoxDialog : Dialog<bool>
  {
    readonly TextBox m_text = new TextBox();
    public StringBoxDialog(string title, string message, bool allowEmpty)
    {
      Title = title;
      AllowEmpty = allowEmpty;
      var ok = new Button { Text = "OK" };
      var cancel = new Button { Text = "Cancel" };
      ok.Click += (s, e) => { if (AllowEmpty || !string.IsNullOrEmpty(m_text.Text)) Close(true); };
      cancel.Click += (s, e) => Close(false);
      DefaultButton = ok;
      AbortButton = cancel;
      PositiveButtons.Add(ok);
      NegativeButtons.Add(cancel);
      Content = new TableLayout { Spacing = new Eto.Drawing.Size(5, 5), Rows = { new TableRow(new Label { Text = message }), new TableRow(m_text) } };
    }
    public bool AllowEmpty { get; }
    /// <summary>The text in the box.</summary>
    public string Value { get { return m_text.Text; } set { m_text.Text = value; } }
  }
}
