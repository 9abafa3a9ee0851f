// Stand-in for the host's test dialog of the annotation text editor: edits a text entity's text.
using Eto.Forms;
using Rhino.Geometry;

namespace AnnotationsUI
{
  public class AnnotationTextCommandDialog : Rhino.UI.Forms.CommandDialog
  {
    public AnnotationTextCommandDialog(TextEntity textEntity)
    {
      Title = "Text";
      TextEntity = textEntity;
      TextBox = new TextArea { Text = textEntity?.PlainText ?? string.Empty };
      TextBox.TextChanged += (sender, e) => { if (TextEntity != null) TextEntity.PlainText = TextBox.Text; };
      Content = TextBox;
    }

    public TextEntity TextEntity { get; }
    public TextArea TextBox { get; }
  }
}
