using Eto.Forms;
using Rhino.UI;
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI.Forms;

namespace Commands.Commands.Developer.Galrivel
{
  /// <summary>
  /// Example class to modify a text object's raw string.
  /// Provides four multi-line text boxes, one for user input, the others to show the parsed, user and plain strings.
  /// </summary>

  public class TestTextStringPanel : Panel
  {
    public TestTextStringPanel(TestTextStringVM vm)
    {
      DataContext = vm;
      // The main UI Panel is composed of a TableLayout with four controls showing raw text, parsed text,
      // user text, and plain text. The controls are multi-line text boxes.

      TextArea source = new TextArea { Size = new Eto.Drawing.Size(-1, 200) };
      // OneWayToSource: typing only fills RawText in the view model; the box is not filled from
      // the current text.
      source.TextBinding.BindDataContext((TestTextStringVM m) => m.RawText, DualBindingMode.OneWayToSource);

      TextArea parsed = new TextArea { ReadOnly = true, Size = new Eto.Drawing.Size(-1, 200) };
      // The read-only boxes are bound one way and refresh only when the view model raises
      // PropertyChanged, which happens after Update.
      parsed.TextBinding.BindDataContext((TestTextStringVM m) => m.ParsedText, DualBindingMode.OneWay);

      TextArea user_text = new TextArea { ReadOnly = true, Size = new Eto.Drawing.Size(-1, 60) };
      user_text.TextBinding.BindDataContext((TestTextStringVM m) => m.PlainUserText, DualBindingMode.OneWay);

      TextArea plain_text = new TextArea { ReadOnly = true, Size = new Eto.Drawing.Size(-1, 60) };
      plain_text.TextBinding.BindDataContext((TestTextStringVM m) => m.PlainText, DualBindingMode.OneWay);

      // This button applies the raw text; the dialog has its own Close button.
      Button update_button = new Button { Text = "Update" };
      update_button.Click += Updatebutton_Click;

      TableLayout layout = new TableLayout
      {
        Spacing = new Eto.Drawing.Size(5, 5),
      };
      layout.Rows.Add(new TableRow(new TableCell(new Label { Text = "Type here and press Update to change text" })));
      // Only the input row scales with the dialog height; the output rows keep their set heights.
      layout.Rows.Add(new TableRow { Cells = { source }, ScaleHeight = true });
      layout.Rows.Add(new TableRow { Cells = { update_button }, ScaleHeight = false });
      layout.Rows.Add(new TableRow(new TableCell(new Label { Text = "Rtf text recomposed" })));
      layout.Rows.Add(new TableRow { Cells = { parsed }, ScaleHeight = false });
      layout.Rows.Add(new TableRow(new TableCell(new Label { Text = "User text" })));
      layout.Rows.Add(new TableRow { Cells = { user_text }, ScaleHeight = false });
      layout.Rows.Add(new TableRow(new TableCell(new Label { Text = "Plain text" })));
      layout.Rows.Add(new TableRow { Cells = { plain_text }, ScaleHeight = false });
      Content = layout;
    }

    /// <summary>
    /// Use the current raw string to make a text.
    /// </summary>
    private void Updatebutton_Click(object sender, EventArgs e)
    {
      (DataContext as TestTextStringVM).UpdateText();
    }

  }
}
