using Commands.ViewModels;
using Eto.Forms;

namespace Commands.UI
{
  /// <summary>
  /// The text of a TextWrapViewModel in a word-wrapping text area; edits go back to the view model.
  /// </summary>
  public class WrapPanel : Panel
  {
    public WrapPanel(TextWrapViewModel viewModel)
    {
      DataContext = viewModel;
      var text = new TextArea { Wrap = true, AcceptsReturn = true, AcceptsTab = true };
      text.TextBinding.BindDataContext((TextWrapViewModel m) => m.TextString);
      Padding = 8;
      Content = text;
    }
  }
}
