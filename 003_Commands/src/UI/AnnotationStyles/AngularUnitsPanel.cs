/*
 * Builds the angular-units page of the annotation style editor as a four-row table: angle display
 * format, angle resolution, round-off and zero suppression. Each editor is bound two-way to a
 * StyleViewModel property that reaches the controls through the data context. Edits therefore flow
 * straight to the view model, and view model changes refresh the controls without further code
 * here. The controls are built once, from the constructor.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.PlugIns;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using Rhino.UI.ObjectPropertiesPanel;
using Rhino.UI.Runtime;

namespace Commands.UI.AnnotationStyles
{
  class AngularUnitsPanel : StyleBasePanel
  {
    private Label m_ang_units_label;
    private Label m_ang_res_label;
    private DropDown m_ang_resolution_list;
    private Label m_ang_round_label;
    private NumericUpDownWithUnitParsing m_ang_round_edit;
    private Label m_ang_zero_label;
    private ZeroSuppressControl m_ang_zero_control;

    public AngularUnitsPanel()
      : base(true)
    {
      InitializeComponents();
    }

    protected void InitializeComponents()
    {
      var angc = new EnumDropDown<DimensionStyle.AngleDisplayFormat>
      {
        GetText = v => Names.AngularUnitDescriptions[v],
        SortAlphabetically = false
      };
      // Accepting every value lists all AngleDisplayFormat members.
      angc.AddValue +=
        (sender, e) => { e.ShouldAdd = true; };
      angc.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.AngleFormat, DualBindingMode.TwoWay);

      m_ang_units_label = NewEditControlLabel(Localization.LocalizeString("Angular units:", this, 1002));
      var ang_units = new TableRow
      {
        Cells = { m_ang_units_label, angc, null }
      };

      m_ang_res_label = NewEditControlLabel(Localization.LocalizeString("Angular resolution:", this, 1003));


      m_ang_resolution_list = new DropDown();
      // Both the items and the selection are bound. DataStore takes the choices from
      // AngleResolutions, and AngleResolution holds the selected index into that list.
      m_ang_resolution_list.BindDataContext(c => c.DataStore, (StyleViewModel m) => m.AngleResolutions, DualBindingMode.TwoWay);
      m_ang_resolution_list.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.AngleResolution, DualBindingMode.TwoWay);

      var resolution = new TableRow
      {
        Cells = { m_ang_res_label, m_ang_resolution_list, null }
      };

      m_ang_round_label = NewEditControlLabel(Localization.LocalizeString("Round off:", this, 1004));
      m_ang_round_edit = NewNumericStepper(3, 0.1, 0.0);
      m_ang_round_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.AngleRoundOff, DualBindingMode.TwoWay);
      var round = new TableRow
      {
        Cells = { m_ang_round_label, m_ang_round_edit, null }
      };

      m_ang_zero_label = NewEditControlLabel(Localization.LocalizeString("Zero suppression:", this, 1005));
      m_ang_zero_control = new ZeroSuppressControl();
      m_ang_zero_control.AddValue +=
        (sender, e) =>
        {
          // The three feet and inch suppression modes are left out, so only the remaining
          // ZeroSuppression values are offered.
          e.ShouldAdd = (e.Value != DimensionStyle.ZeroSuppression.SuppressZeroFeet && e.Value != DimensionStyle.ZeroSuppression.SuppressZeroFeetAndZeroInches
            && e.Value != DimensionStyle.ZeroSuppression.SuppressZeroInches);
        };

      m_ang_zero_control.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.AngleZeroSuppress, DualBindingMode.TwoWay);

      var zero = new TableRow
      {
        Cells = { m_ang_zero_label, m_ang_zero_control, null }
      };

      // The trailing null cells and null row take the spare width and height, keeping the controls
      // packed to the top left.
      Content = new TableLayout
      {
        Spacing = StandardLayout.Spacing,
        Padding = new Eto.Drawing.Padding(0),
        Rows =
        {
          ang_units,
          resolution,
          round,
          zero,
          null
        }
      };
    }
  }
}
