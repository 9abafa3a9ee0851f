// Stand-in for the host's collapsible section: a header and its content panel.
namespace Rhino.UI.Controls
{
  public class ExpanderHeader : Eto.Forms.Panel
  {
    public ExpanderHeader()
    {
      ContentPanel = new Eto.Forms.Panel();
      Content = new Eto.Forms.StackLayout { Items = { m_header, ContentPanel } };
    }
    readonly Eto.Forms.Label m_header = new Eto.Forms.Label();
    public string Text { get { return m_header.Text; } set { m_header.Text = value; } }
    public Eto.Forms.Panel ContentPanel { get; }
    public int ContentIndent { get; set; }
    bool m_expanded = true;
    /// <summary>
    /// Here collapsing only raises ExpandedChanged; the host's section also hides its content.
    /// </summary>
    public bool Expanded { get { return m_expanded; } set { if (m_expanded == value) return; m_expanded = value; ExpandedChanged?.Invoke(this, System.EventArgs.Empty); } }
    public event System.EventHandler ExpandedChanged;
    public bool Collapsible { get; set; } = true;
    public bool UseLargeText { get; set; }
    public void SetHeaderContent(string text) { Text = text; }
  }
}
