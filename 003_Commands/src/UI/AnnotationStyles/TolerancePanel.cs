/*
 * Builds the tolerance section of an annotation style editor as label and control rows: a format
 * dropdown, primary and alternate resolution dropdowns, upper and lower value steppers, and a text
 * height scale in percent. Every control binds to a StyleViewModel through the inherited
 * DataContext, so the panel holds no values of its own. Most rows are enabled only while the view
 * model reports a tolerance as defined. The lower value also needs a non-symmetrical format.
 * Changing the primary resolution re-reads the upper and lower steppers' bindings, so their
 * decimal places and increment follow the new resolution.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using System;

namespace Commands.UI.AnnotationStyles
{
  class TolerancePanel : StyleBasePanel
  {
    public TolerancePanel() : base(true)
    {
      InitializeComponents();
    }

    protected void InitializeComponents()
    {
      m_tol_style_label = NewEditControlLabel(Localization.LocalizeString("Tolerance style:", this, 1060));
      m_tol_style_dropdown = new EnumDropDown<DimensionStyle.ToleranceDisplayFormat>();
      // Display text comes from ToleranceFormatDict.Formats, keyed by enum value. Turning off
      // alphabetical sorting keeps the list in enum order.
      m_tol_style_dropdown.GetText = v => ToleranceFormatDict.Formats[v];
      m_tol_style_dropdown.SortAlphabetically = false;
      m_tol_style_dropdown.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.ToleranceFormat, DualBindingMode.TwoWay);

      var style_row = new TableRow(m_tol_style_label, m_tol_style_dropdown, null);

      m_tol_res_label = NewEditControlLabel(Localization.LocalizeString("Resolution:", this, 1061));
      m_tol_res_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      m_tol_resolution_list = new DropDown();
      m_tol_resolution_list.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);

      // Both resolution dropdowns share the ToleranceLinearResolutions list and bind by selected
      // index, so the view model stores a position in that list rather than the resolution text.
      m_tol_resolution_list.DataStore = StyleViewModel.ToleranceLinearResolutions;
      m_tol_resolution_list.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.ToleranceResolution, Eto.Forms.DualBindingMode.TwoWay);
      // Pulling fresh values from the view model into both steppers makes their bound
      // DecimalPlaces and Increment, which come from the resolution, take effect at once. The
      // handler reads m_tol_upper_edit and m_tol_lower_edit when it fires, and those fields are
      // assigned further down, so it must not fire before this method has finished.
      m_tol_resolution_list.SelectedKeyChanged += (object o, EventArgs ea) =>
      {
        m_tol_upper_edit.UpdateBindings(Eto.Forms.BindingUpdateMode.Destination);
        m_tol_lower_edit.UpdateBindings(Eto.Forms.BindingUpdateMode.Destination);
      };
      var rez_row = new TableRow(m_tol_res_label, m_tol_resolution_list, null);

      m_alt_tol_res_label = NewEditControlLabel(Localization.LocalizeString("Alt resolution:", this, 1404));
      m_alt_tol_res_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      m_alt_tol_resolution_list = new DropDown();
      m_alt_tol_resolution_list.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      m_alt_tol_resolution_list.DataStore = StyleViewModel.ToleranceLinearResolutions;
      // Unlike the primary list, this one has no handler that refreshes the steppers.
      m_alt_tol_resolution_list.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.AltToleranceResolution, Eto.Forms.DualBindingMode.TwoWay);
      var alt_rez_row = new TableRow(m_alt_tol_res_label, m_alt_tol_resolution_list, null);

      m_tol_upper_label = NewEditControlLabel(Localization.LocalizeString("Upper value:", this, 1062));
      m_tol_upper_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      m_tol_upper_edit = NewNumericStepper(decimalPlaces: 3, increment: 0.01);
      // Decimal places start at 3 and then follow the view model's resolution, while this setting
      // allows up to 6 digits after the point.
      m_tol_upper_edit.MaximumDecimalPlaces = 6;
      m_tol_upper_edit.BindDataContext(c => c.DecimalPlaces, (StyleViewModel m) => m.PlusMinusToleranceResolutionDecimalPlaces);
      m_tol_upper_edit.BindDataContext(c => c.Increment, (StyleViewModel m) => m.PlusMinusToleranceResolutionIncrement);
      m_tol_upper_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      m_tol_upper_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.ToleranceUpperValue, Eto.Forms.DualBindingMode.TwoWay);
      var upper_row = new TableRow(m_tol_upper_label, m_tol_upper_edit, null);

      m_tol_lower_label = NewEditControlLabel(Localization.LocalizeString("Lower value:", this, 1063));
      // The lower row uses IsToleranceDefinedAndIsNotSymmetrical, so with a symmetrical format
      // only the upper value can be edited.
      m_tol_lower_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefinedAndIsNotSymmetrical);
      m_tol_lower_edit = NewNumericStepper(decimalPlaces: 3, increment: 0.01);
      m_tol_lower_edit.MaximumDecimalPlaces = 6;
      m_tol_lower_edit.BindDataContext(c => c.DecimalPlaces, (StyleViewModel m) => m.PlusMinusToleranceResolutionDecimalPlaces);
      m_tol_lower_edit.BindDataContext(c => c.Increment, (StyleViewModel m) => m.PlusMinusToleranceResolutionIncrement);
      m_tol_lower_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefinedAndIsNotSymmetrical);
      m_tol_lower_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.ToleranceLowerValue, Eto.Forms.DualBindingMode.TwoWay);
      var lower_row = new TableRow(m_tol_lower_label, m_tol_lower_edit, null);

      m_tol_heightscale_label = NewEditControlLabel(Localization.LocalizeString("Text height scale:", 1587));
      m_tol_heightscale_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      m_tol_heightscale_edit = NewNumericStepper(0, 10.0, 1.0, 100.0);
      m_tol_heightscale_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsToleranceDefined);
      // The stepper works in percent and the model stores a factor: typing 75 stores 0.75, and a
      // model value of 1.2 shows as 120.
      m_tol_heightscale_edit.ValueBinding
              .Convert(d => d / 100.0, d => d * 100.0)
              .BindDataContext<StyleViewModel>(m => m.ToleranceHeightScale, Eto.Forms.DualBindingMode.TwoWay);

      // The percent sign sits in a nested layout next to the stepper, whose cell is scaled to take
      // the spare width. On Windows a space is added before the sign.
      var height_row = new TableRow(m_tol_heightscale_label,
        new TableLayout
        {
          Rows =
          {
            new TableRow(new TableCell(m_tol_heightscale_edit, true),
                         new Label
                         {
                           Text = (HostUtils.RunningOnWindows ? " " : "") + Localization.LocalizeString("%", 1588),
                           VerticalAlignment = VerticalAlignment.Center
                         }
                         )
          }
        }
        , null);

      // The trailing null row is an empty row that takes the leftover height, so the rows above
      // keep their natural size.
      Content = new TableLayout
      {
        Spacing = StandardLayout.Spacing,
        Padding = new Padding(0),
        Rows =
        {
          style_row,
          rez_row,
          alt_rez_row,
          upper_row,
          lower_row,
          height_row,
          null
        }
      };
    }

    private void OnResolutionChanged(object sender, EventArgs e)
    {
      m_tol_upper_edit.UpdateBindings(BindingUpdateMode.Destination);
      m_tol_lower_edit.UpdateBindings(BindingUpdateMode.Destination);
    }

    // subcontrols
    DropDown m_tol_resolution_list;
    DropDown m_alt_tol_resolution_list;
    NumericUpDownWithUnitParsing m_tol_upper_edit;
    NumericUpDownWithUnitParsing m_tol_lower_edit;
    NumericUpDownWithUnitParsing m_tol_heightscale_edit;
    Label m_tol_style_label;
    EnumDropDown<DimensionStyle.ToleranceDisplayFormat> m_tol_style_dropdown;
    Label m_tol_res_label;
    Label m_alt_tol_res_label;
    Label m_tol_upper_label;
    Label m_tol_lower_label;
    Label m_tol_heightscale_label;
  }
}
