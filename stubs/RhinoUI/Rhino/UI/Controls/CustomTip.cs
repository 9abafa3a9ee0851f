// Stand-in for the host's floating tip window (a borderless form holding one line of text).
namespace Rhino.UI.Controls
{
  public class CustomTip : Eto.Forms.FloatingForm
  {
    readonly Eto.Forms.Label m_label = new Eto.Forms.Label();

    public CustomTip()
    {
      WindowStyle = Eto.Forms.WindowStyle.None;
      ShowInTaskbar = false;
      Resizable = false;
      Content = m_label;
    }

    public string Text
    {
      get => m_label.Text;
      set => m_label.Text = value;
    }
  }
}
