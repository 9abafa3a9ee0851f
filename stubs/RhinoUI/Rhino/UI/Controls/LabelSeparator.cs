// Stand-in for the host's caption with a line after it.
namespace Rhino.UI.Controls
{
  public class LabelSeparator : Eto.Forms.Panel
  {
    readonly Eto.Forms.Label m_label = new Eto.Forms.Label();
    public LabelSeparator() { Content = m_label; }
    public LabelSeparator(string text) : this() { Text = text; }
    public string Text { get { return m_label.Text; } set { m_label.Text = value; } }
    public Eto.Forms.BindableBinding<Eto.Forms.TextControl, string> TextBinding => m_label.TextBinding;
  }
}
