/*
 * Shows a resizable modal dialog that mixes hand-built table rows with an OptionsList, all bound
 * to one view model held by the command. The A, B and C text boxes in the options list write to
 * the model through DataContext bindings. The labels under Values read the same properties, so
 * edits there show up in those labels. The plain text and numeric rows are not bound and hold no
 * state. The dialog's result becomes the command's result.
 */
using System.Drawing;
using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

using Padding = Eto.Drawing.Padding;
using Size = Eto.Drawing.Size;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestOptionsGridList : Rhino.Commands.Command
  {
    public override string EnglishName => nameof(TestOptionsGridList);

    /// <summary>
    /// Created once per command instance, so text entered in one run is still shown the next time
    /// the dialog opens.
    /// </summary>
    TestOptionsGridList.MyViewModel ViewModel { get; } = new TestOptionsGridList.MyViewModel();

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var aDump = new Label();
      // These labels mirror A, B and C. Their bindings resolve only once DataContext is assigned
      // below.
      aDump.TextBinding.BindDataContext((MyViewModel m) => m.A);
      var bDump = new Label();
      bDump.TextBinding.BindDataContext((MyViewModel m) => m.B);
      var cDump = new Label();
      cDump.TextBinding.BindDataContext((MyViewModel m) => m.C);

      var dialog = new CommandDialog()
      {
        Resizable = true,
        Content = new RhinoTableLayout(RhinoLayout.PaddingType.None, RhinoLayout.SpacingType.None)
        {
          Spacing = new Size(0, 0),
          Rows =
        {
          "Table",
          NewDivider(),
          NewRow("One"),
          NewDivider(),
          NewRow("Two"),
          NewDivider(),
          NewNumericRow("NumericControl 1"),
          NewDivider(),
          NewNumericRow("NumericControl 2"),
          NewDivider(),
          new TableRow(new TableCell(new Button {Text = "Button"}, true)),

          NewDivider(),

          NewRow("Three"),
          NewDivider(),
          NewOptionsList(),
          "Values",
          NewDivider(),
          new DumpTextValue("AAA->", aDump),
          new DumpTextValue("BBB->", bDump),
          new DumpTextValue("CCC->", cDump),
          null
        }
        }
      };
      // DataContext set on the dialog reaches every BindDataContext binding in its content,
      // including those inside the options list.
      dialog.DataContext = ViewModel;

      return dialog.ShowModal(RhinoEtoApp.MainWindow);
    }

    /// <summary>
    /// Only the AAA, BBB and first CCC text boxes are bound. The numeric items and the second CCC
    /// row start empty and write nowhere.
    /// </summary>
    private OptionsList NewOptionsList()
    {
      var pushButton = new Button { Text = "Push Me" };
      pushButton.Click += (s, e) => Dialogs.ShowMessage("Button clicked!", "OptionsList");
      OptionsList oList;

      oList = new OptionsList();
      var textBoxA = new TextBox();
      textBoxA.TextBinding.BindDataContext((MyViewModel m) => m.A);
      var textBoxB = new TextBox();
      textBoxB.TextBinding.BindDataContext((MyViewModel m) => m.B);

      oList.AddSection("OptionsList", 0);
      oList.AddSectionItem("AAA", textBoxA, 1);
      oList.AddSectionItem("BBB", textBoxB, 1);
      oList.AddSectionItem("Numeric 1", new NumericUpDownWithUnitParsing(precise: true));
      oList.AddSectionItem("Numeric 2", new NumericUpDownWithUnitParsing(precise: true));

      var textBoxC = new TextBox();
      textBoxC.TextBinding.BindDataContext((MyViewModel m) => m.C);
      oList.AddSectionItem("CCC", textBoxC);

      // This creates a row that will look like a label or section header and have the lines extend to the end of the view line.
      oList.AddItem(new OptionsListFullRowItem(pushButton) { DrawGridLine = false });
      oList.AddSectionItem("CCC", new TextBox());

      return oList;
    }

    protected TableRow NewDivider()
    {
      // A one-unit-high divider in a scaling cell draws a thin line across the full width of the
      // table.
      return new TableRow(new TableCell(new Divider {Height = 1}, true));
    }

    /// <summary>
    /// Shared height for the borderless inputs in NewRow and NewNumericRow.
    /// </summary>
    int ControlHeight => 20;

    private TableLayout NewNumericRow(string text)
    {
      // The left padding of 10 indents the label. Both cells scale, so label and input share the
      // row width.
      return new TableLayout
      {
        Padding = new Padding(10, 0, 0, 0),
        Spacing = new Size(0, 0),
        Rows =
        {
          new TableRow(
            new TableCell(new Label{Text = text}, true),
            new TableCell(new NumericUpDownWithUnitParsing(precise: true)
            {
              ShowBorder = false,
              Height = ControlHeight
            }, true))
        }
      };
    }

    private TableLayout NewRow(string text)
    {
      return new TableLayout
      {
        Padding = new Padding(10, 0, 0, 0),
        Spacing = new Size(0, 0),
        Rows =
        {
          new TableRow(
            new TableCell(new Label{Text = text}, true),
            new TableCell(new TextBox { ShowBorder = false, Height = ControlHeight}, true))
        }
      };
    }

    /// <summary>
    /// One row pairing a fixed caption with a bound label, with 4 units of horizontal spacing
    /// between them.
    /// </summary>
    class DumpTextValue : TableLayout
    {
      public DumpTextValue(string text, Label control)
      {
        Padding = 0;
        Spacing = new Size(4, 0);
        Rows.Add(new TableRow(new TableCell(text, true), new TableCell(control, true)));
      }
    }

    /// <summary>
    /// Each getter turns an unset null into an empty string, so a new model shows empty text rather
    /// than null. Each setter goes through SetProperty.
    /// </summary>
    class MyViewModel : Rhino.UI.ViewModel
    {
      string _a;
      public string A
      {
        get => _a ?? "";
        set => SetProperty(value, ref _a);
      }
      string _b;
      public string B
      {
        get => _b ?? "";
        set => SetProperty(value, ref _b);
      }
      string _c;
      public string C
      {
        get => _c ?? "";
        set => SetProperty(value, ref _c);
      }      
    }
  }
}
