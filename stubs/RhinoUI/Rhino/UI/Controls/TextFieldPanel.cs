// Stand-in for the host's text field picker: a list of the field functions and a box for the
// argument, shown in a command dialog whose OK leaves the choice in the view model.
using Eto.Forms;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;

namespace Rhino.UI.Controls
{
  public class TextFieldPanel : Panel
  {
    public TextFieldPanel(TextFieldViewModel viewModel)
    {
      DataContext = viewModel;
      var fields = new ListBox { DataStore = viewModel.FieldNames, Height = 120 };
      fields.SelectedValueBinding.BindDataContext((TextFieldViewModel m) => m.SelectedField);
      var argument = new TextBox();
      argument.TextBinding.BindDataContext((TextFieldViewModel m) => m.Argument);
      Content = new TableLayout { Spacing = new Eto.Drawing.Size(4, 4), Rows = { fields, argument } };
    }
    /// <summary>The dialog that shows the picker, at the screen position when one is given.</summary>
    public static CommandDialog CreateDialog(TextFieldViewModel viewModel, Eto.Drawing.Point? location)
    {
      var dialog = new CommandDialog { Title = "Text Field", Content = new TextFieldPanel(viewModel), DataContext = viewModel };
      if (location.HasValue) dialog.Location = location.Value;
      return dialog;
    }
  }
}
