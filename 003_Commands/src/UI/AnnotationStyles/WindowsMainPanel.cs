/*
 * Lays out the main annotation styles page: a button row above a styles grid, with two checkboxes
 * to the right of the grid that turn model-space and layout-space annotation scaling on or off in
 * the StylesViewModel. The view model is the panel's DataContext, and the grid, buttons and
 * checkboxes inherit it for their bindings.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI.AnnotationStyles
{
  class WindowsMainPanel : Panel
  {
    public WindowsMainPanel(StylesViewModel viewModel)
    {
      DataContext = viewModel;
      InitializeComponents();
    }

    /// <summary>
    /// Both this and StylesViewModel return null when the DataContext is not a StylesViewModel.
    /// </summary>
    public Rhino.RhinoDoc Document => StylesViewModel?.Document;

    public StylesViewModel StylesViewModel => DataContext as StylesViewModel;

    private void InitializeComponents()
    {

      var stylesGrid = new StylesGridView();
      stylesGrid.AllowColumnReordering = false;

      var buttonRow = new StylesButtonRow();


      // The grid's cell is scaled to take the spare width, leaving the checkbox column at its
      // natural width.
      var bottomRow = new TableLayout {Rows = {new TableRow(
        new TableCell(stylesGrid, true),
        CheckBoxLayout()
      )}
      };


      Content = new TableLayout { Rows = { buttonRow, bottomRow } };
    }

    /// <summary>
    /// Being static, it uses no instance state. The checkboxes bind to whatever StylesViewModel is
    /// the DataContext of the control they are placed in.
    /// </summary>
    public static StackLayout CheckBoxLayout()
    {
      var modelSpaceCheckBox = new CheckBox
      {
        Text = Localization.LocalizeString("Enable model space scaling", 91),
        ThreeState = false
      };
      modelSpaceCheckBox.BindDataContext(c => c.Checked, (StylesViewModel m) => m.ModelSpaceAnnotationScalingEnabled);

      var layoutSpaceCheckBox = new CheckBox
      {
        Text = Localization.LocalizeString("Enable layout space scaling", 1263),
        ThreeState = false
      };
      layoutSpaceCheckBox.BindDataContext(c => c.Checked, (StylesViewModel m) => m.LayoutSpaceAnnotationScalingEnabled);

      return new StackLayout
      {
        Padding = new Padding(StandardLayout.Padding.Left, 0, 0, 0),
        Spacing = StandardLayout.Spacing.Width,
        Orientation = Eto.Forms.Orientation.Vertical,
        Items = { modelSpaceCheckBox, layoutSpaceCheckBox }
      };
    }
  }
}
