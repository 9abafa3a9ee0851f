// Stand-in for the rich text area section of Eto's test application: a rich text area with bold,
// italic and underline buttons for its selection.
using Eto.Forms;

namespace Eto.Test.Sections.Controls
{
  public class RichTextAreaSection : Panel
  {
    public RichTextAreaSection()
    {
      TextArea = new RichTextArea();
      var bold = new Button { Text = "Bold" };
      var italic = new Button { Text = "Italic" };
      var underline = new Button { Text = "Underline" };
      bold.Click += (s, e) => TextArea.SelectionBold = !TextArea.SelectionBold;
      italic.Click += (s, e) => TextArea.SelectionItalic = !TextArea.SelectionItalic;
      underline.Click += (s, e) => TextArea.SelectionUnderline = !TextArea.SelectionUnderline;
      Content = new TableLayout { Spacing = new Eto.Drawing.Size(4, 4), Rows = { new TableLayout(new TableRow(bold, italic, underline, null)), new TableRow(TextArea) { ScaleHeight = true } } };
    }

    /// <summary>The rich text area the section shows.</summary>
    public RichTextArea TextArea { get; }
  }
}
