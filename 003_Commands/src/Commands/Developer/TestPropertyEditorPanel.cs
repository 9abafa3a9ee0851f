/*
 * Shows a semi-modal test dialog holding a property panel of sample hatch-style rows grouped under
 * Properties, Boundary, Colors and Fill headers; two helpers build the drop-downs and the
 * control-plus-button pairs used in those rows.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.DialogPanels;
using Rhino.UI.Forms;
using Commands.UI.DocumentProperties;
using Control = Eto.Forms.Control;
using DropDown = Eto.Forms.DropDown;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.TestCommand)]
  public class TestPropertyEditorPanel : Rhino.Commands.Command
  {
    public override string EnglishName => "TestPropertyEditorPanel";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Create a panel for the dialog
      var panel = new PropertyPanelControl
      {
        Collapsible = true,
        ShowGridLines = false,
        TruncateLabels = true, // set to true to clip labels.  The alternative is to use a tooltip on the whole associated control
        MinControlColumnWidth = 150,
        UniformRowHeight = true
      };

      // Add a header row
      panel.AddHeaderRow("Properties");
      panel.AddRow("Pattern", new HatchDropDownControl(doc, showHatchSolid:false));
      // The base point is shown as a fixed label beside a "..." button rather than as an editable
      // field.
      panel.AddRow("Base Point", ControlAndButton(new Label {Text = "0.000, 0.000, 0.000", VerticalAlignment = VerticalAlignment.Center}, "..."));
      panel.AddRow("Use base point every time", new CheckBox());
      panel.AddRow("Select Boundary Region", new CheckBox());
      // Rotation pairs a numeric field starting at 0 with an R button; Scale below is a lone field
      // starting at 1.
      panel.AddRow("Rotation", ControlAndButton(new NumericUpDownWithUnitParsing(){Value=0.0}, "R"));
      panel.AddRow("Scale", new NumericUpDownWithUnitParsing(){Value=1.0});
      panel.AddRow("Pattern Print Width", CreateDropDown("Default", "0.25 mm", "0.50 mm"));
      panel.AddHeaderRow("Boundary");
      panel.AddRow("Show Boundary", new CheckBox());
      panel.AddRow("Linetype", CreateDropDown("Continuous", "Dashed", "Dotted"));
      panel.AddRow("Linetype Scale", new NumericUpDownWithUnitParsing() { Value = 1.0 });
      panel.AddRow("Boundary Print Width", CreateDropDown("Default", "0.25 mm", "0.50 mm"));
      panel.AddHeaderRow("Colors");
      panel.AddRow("Pattern Color", new DisplayAndPrintColorPicker {
        ShowSideIcons = false,
        ShowLinkButton = true
      });
      panel.AddRow("Background Color", new DisplayAndPrintColorPicker {
        ShowSideIcons = false,
        ShowLinkButton = true
      });
      panel.AddRow("Boundary Color", new DisplayAndPrintColorPicker {
        ShowSideIcons = false,
        ShowLinkButton = true
      });
      panel.AddHeaderRow("Fill");
      panel.AddRow("Fill Style", CreateDropDown("Solid", "Linear Gradient", "Radial Gradient"));

      // The dialog shows only a Close button, opens at a 420 by 640 client size and does not save
      // its position.
      var dialog = new CommandDialog
      {
        Title = "Test Property Editor Panel",
        Resizable = true,
        SavePosition = false,
        Buttons = CommandDialog.ShowButtons.Close,
        ClientSize = new Size(420, 640),
        Content = panel
      };
      // The dialog's result is returned directly as the command result.
      return dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
    }

    /// <summary>
    /// Adds the items in the given order and selects the first, so CreateDropDown("Default", "0.25
    /// mm", "0.50 mm") shows Default; with no items nothing is selected.
    /// </summary>
    internal static DropDown CreateDropDown(params string[] items)
    {
      var combo = new DropDown();
      foreach (var x in items)
        combo.Items.Add(x);
      if(items.Length>0)
        combo.SelectedIndex = 0;
      return combo;
    }

    /// <summary>
    /// Builds a one-row, zero-padding table: the control sits in a cell that takes the spare width,
    /// followed by a 22-pixel-wide button 8 pixels to its right.
    /// </summary>
    private TableLayout ControlAndButton(Control control, string buttonText)
    {
      return new TableLayout()
      {
        Padding = 0,
        Spacing = new Size(8, 0),
        Rows =
        {
          new TableRow(new TableCell(control, true), new TableCell(new Button {Text = buttonText, Width = 22 }))
        },
      };
    }
  }
}
