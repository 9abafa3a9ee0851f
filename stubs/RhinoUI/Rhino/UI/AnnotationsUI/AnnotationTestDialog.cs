// Stand-in for the host's annotation text test dialog: a text area that writes its view model's text.
using Eto.Forms;

namespace Rhino.UI.AnnotationsUI
{
  public class AnnotationTestDialog : Forms.CommandDialog
  {
    public AnnotationTestDialog(AnnotationTestDialogViewModel model)
    {
      Title = "Text";
      DataContext = model;
      TextBox = new TextArea { Text = model?.Text ?? string.Empty };
      TextBox.TextChanged += (sender, e) => { if (model != null) model.Text = TextBox.Text; };
      Content = TextBox;
    }
    public TextArea TextBox { get; }
  }
}
