// Stand-in for the main window of the extended rich text area's test application: the library's
// text area is not to be had, so the window holds Eto's rich text area.
using Eto.Forms;

namespace Eto.ExtendedRichTextArea.TestApp
{
  public class MainForm : Form
  {
    public MainForm()
    {
      TextArea = new RichTextArea();
      Content = TextArea;
    }

    /// <summary>The text area the window shows.</summary>
    public RichTextArea TextArea { get; }
  }
}
