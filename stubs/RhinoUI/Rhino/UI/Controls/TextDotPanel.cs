// Stand-in for the host's dot dialog content: text boxes and a height box bound to TextDotViewModel.
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class TextDotPanel : Panel
  {
    public TextDotPanel(bool showSecondaryText)
    {
      var text = new TextArea();
      text.TextBinding.BindDataContext((ViewModels.TextDotViewModel m) => m.Text);
      var text2 = new TextBox();
      text2.TextBinding.BindDataContext((ViewModels.TextDotViewModel m) => m.Text2);
      var font = new TextBox();
      font.TextBinding.BindDataContext((ViewModels.TextDotViewModel m) => m.FontFace);
      var height = new NumericStepper { MinValue = 1, MaxValue = 100000, DecimalPlaces = 0 };
      height.ValueBinding.BindDataContext((ViewModels.TextDotViewModel m) => m.PixelHeight);
      var layout = new DynamicLayout();
      layout.AddRow(new Label { Text = "Text" });
      layout.AddRow(text);
      if (showSecondaryText) { layout.AddRow(new Label { Text = "Secondary text" }); layout.AddRow(text2); }
      layout.AddRow(new Label { Text = "Font" }, font);
      layout.AddRow(new Label { Text = "Height" }, height);
      Content = layout;
    }
  }
}
