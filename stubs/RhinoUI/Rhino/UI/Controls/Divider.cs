// Stand-in for the host's horizontal divider line with an optional caption.
namespace Rhino.UI.Controls
{
  public class Divider : Eto.Forms.Panel
  {
    readonly Eto.Forms.Label m_label = new Eto.Forms.Label();
    public Divider() { Content = m_label; }
    public Divider(string text) : this() { Text = text; }
    public string Text { get { return m_label.Text; } set { m_label.Text = value; } }
  }
}
