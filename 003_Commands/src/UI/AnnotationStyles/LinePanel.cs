/*
 * Builds the panel that edits the dimension-line settings of an annotation style: text placement
 * for linear and radial dimensions, extension and offset lengths, line suppression, baseline
 * spacing, centermark and decimal separator. Each control is bound to a StyleViewModel property
 * through the data context, so edits and displayed values pass through those bindings and not
 * through fields read back later. The constructor creates and binds every control first, then lays
 * them out in a three-column TableLayout. The fixed-length-extension checkbox decides which of two
 * steppers can be edited.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;
using System;

namespace Commands.UI.AnnotationStyles
{
  class LinePanel : StyleBasePanel
  {
    /// <summary>
    /// Linear-dimension text placement controls; the fields below starting at m_dimradial repeat
    /// this set for radial dimensions, bound to the Radial view model properties.
    /// </summary>
    EnumDropDown<DimensionStyle.LeaderContentAngleStyle> m_dim_alignment_list;
    Label m_dim_location_label;
    EnumDropDown<DimensionStyle.TextLocation> m_dim_location_list;
    CheckBox m_dim_horizontal_to_view;

    EnumDropDown<DimensionStyle.LeaderContentAngleStyle> m_dimradial_alignment_list;
    Label m_dimradial_location_label;
    EnumDropDown<DimensionStyle.TextLocation> m_dimradial_location_list;
    CheckBox m_dimradial_horizontal_to_view;

    /// <summary>
    /// Numeric length settings; the label fields pair with the stepper after them and share its
    /// layout row.
    /// </summary>
    Label m_dle_label;
    NumericUpDownWithUnitParsing m_dimension_extend;
    Label m_exe_label;
    NumericUpDownWithUnitParsing m_extension_extend;
    Label m_exo_label;
    NumericUpDownWithUnitParsing m_extension_offset;
    NumericUpDownWithUnitParsing m_fixed_extension_length_up_down;
    CheckBox m_fixed_extension_check;
    Label m_dli_label;
    NumericUpDownWithUnitParsing m_baseline_spacing;
    Label m_cm_size_label;
    NumericUpDownWithUnitParsing m_cm_size_up_down;
    Label m_cm_style_label;
    EnumDropDown<DimensionStyle.CenterMarkStyle> m_cm_style_control;
    Label m_ds_char_label;
    DropDown m_ds_char_control;

    /// <summary>
    /// Suppression toggles for each dimension line and extension line, laid out as two side-by-side
    /// pairs.
    /// </summary>
    CheckBox m_suppress_dimline1;
    CheckBox m_suppress_dimline2;
    CheckBox m_suppress_ext1;
    CheckBox m_suppress_ext2;

    public LinePanel()
      : base(true)
    {
      m_dim_location_label = NewEditControlLabel(Localization.LocalizeString("Dimension text:", this, 23));
      m_dim_horizontal_to_view = new CheckBox() { Text = Localization.LocalizeString("Horizontal to view", 24) };
      m_dim_horizontal_to_view.BindDataContext(c => c.Checked, (StyleViewModel m) => m.DimHorizontalToView);
      // SortAlphabetically is off, so entries keep the enum's declaration order, and GetText gives
      // each one its display text from TextLocationDict.Location.
      m_dim_location_list = new EnumDropDown<DimensionStyle.TextLocation>()
      {
        GetText = v => TextLocationDict.Location[v],
        SortAlphabetically = false
      };
      // The filter drops InLine, so that location can't be picked from this list; every other
      // TextLocation value is kept.
      m_dim_location_list.AddValue += (sender, e) => e.ShouldAdd = (e.Value != DimensionStyle.TextLocation.InLine);
      m_dim_location_list.SelectedValueBinding.BindDataContext((StyleViewModel m) => m.DimTextLocation);

      m_dim_alignment_list = new EnumDropDown<DimensionStyle.LeaderContentAngleStyle>
      {
        GetText = s => StyleViewModel.LeaderContentAlignmentDescriptions[s]
      };
      // Only Aligned and Horizontal pass this filter, so the alignment list offers exactly those
      // two choices.
      m_dim_alignment_list.AddValue += (s, e) => e.ShouldAdd = ((e.Value == DimensionStyle.LeaderContentAngleStyle.Aligned) || (e.Value == DimensionStyle.LeaderContentAngleStyle.Horizontal));
      m_dim_alignment_list.SelectedValueBinding.BindDataContext((StyleViewModel m) => m.DimTextAlignment);

      m_dimradial_location_label = NewEditControlLabel(Localization.LocalizeString("Radial dimension text:", this, 25));
      m_dimradial_horizontal_to_view = new CheckBox() { Text = Localization.LocalizeString("Horizontal to view", 160) };
      m_dimradial_horizontal_to_view.BindDataContext(c => c.Checked, (StyleViewModel m) => m.DimRadialHorizontalToView);
      m_dimradial_location_list = new EnumDropDown<DimensionStyle.TextLocation>()
      {
        GetText = v => TextLocationDict.Location[v],
        SortAlphabetically = false
      };
      // Same InLine filter as the linear list, so both location lists offer the same choices.
      m_dimradial_location_list.AddValue += (sender, e) => e.ShouldAdd = (e.Value != DimensionStyle.TextLocation.InLine);
      m_dimradial_location_list.SelectedValueBinding.BindDataContext((StyleViewModel m) => m.DimRadialTextLocation);

      m_dimradial_alignment_list = new EnumDropDown<DimensionStyle.LeaderContentAngleStyle>
      {
        GetText = s => StyleViewModel.LeaderContentAlignmentDescriptions[s]
      };
      m_dimradial_alignment_list.AddValue += (s, e) => e.ShouldAdd = ((e.Value == DimensionStyle.LeaderContentAngleStyle.Aligned) || (e.Value == DimensionStyle.LeaderContentAngleStyle.Horizontal));
      m_dimradial_alignment_list.SelectedValueBinding.BindDataContext((StyleViewModel m) => m.DimRadialTextAlignment);

      m_dle_label = NewEditControlLabel(Localization.LocalizeString("Dimension line extension:", 335));
      m_dimension_extend = NewNumericStepper();
      m_dimension_extend.BindDataContext(c => c.Value, (StyleViewModel m) => m.DimensionLineExtension);
      m_exe_label = NewEditControlLabel(Localization.LocalizeString("Extension line extension:", 357));
      m_extension_extend = NewNumericStepper();
      m_extension_extend.BindDataContext(c => c.Value, (StyleViewModel m) => m.ExtensionLineExtension);
      m_exo_label = NewEditControlLabel(Localization.LocalizeString("Extension line offset:", 385));
      m_extension_offset = NewNumericStepper();
      m_extension_offset.BindDataContext(c => c.Value, (StyleViewModel m) => m.ExtensionLineOffset);
      // Offset is editable only while FixedLengthExtension is false; the fixed-length stepper
      // below uses the opposite condition, so one of the two is editable at a time.
      m_extension_offset.BindDataContext(c => c.Enabled, (StyleViewModel m) => !m.FixedLengthExtension);
      m_fixed_extension_length_up_down = NewNumericStepper();
      m_fixed_extension_length_up_down.ValueBinding.BindDataContext((StyleViewModel m) => m.FixedExtensionLength);
      m_fixed_extension_length_up_down.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.FixedLengthExtension);
      m_fixed_extension_check = NewCheckBox(Localization.LocalizeString("Fixed length extension:", 1038), false);
      m_fixed_extension_check.CheckedBinding.BindDataContext((StyleViewModel m) => m.FixedLengthExtension);
      // Both steppers get their Enabled state from FixedLengthExtension. Refreshing their bindings
      // in the Destination direction when the box is toggled reads the model again, so the enabled
      // state switches as soon as the checkbox changes.
      m_fixed_extension_check.CheckedChanged += (o, ea) =>
      {
        m_extension_offset.UpdateBindings(BindingUpdateMode.Destination);
        m_fixed_extension_length_up_down.UpdateBindings(BindingUpdateMode.Destination);
      };
      m_dli_label = NewEditControlLabel(Localization.LocalizeString("Baseline spacing:", this, 172));
      m_baseline_spacing = NewNumericStepper();
      m_baseline_spacing.BindDataContext(c => c.Value, (StyleViewModel m) => m.BaselineSpacing);
      m_cm_size_label = NewEditControlLabel(Localization.LocalizeString("Centermark size:", this, 1039));
      m_cm_size_up_down = NewNumericStepper();
      m_cm_size_up_down.ValueBinding.BindDataContext((StyleViewModel m) => m.CentermarkSize);
      m_cm_style_label = NewEditControlLabel(Localization.LocalizeString("Centermark style:", this, 1040));
      m_cm_style_control = new EnumDropDown<DimensionStyle.CenterMarkStyle>
      {
        GetText = s => StyleViewModel.CentermarkStyleDescriptions[s]
      };
      m_cm_style_control.SelectedValueBinding.BindDataContext((StyleViewModel m) => m.CentermarkStyle);

      m_ds_char_label = NewEditControlLabel(Localization.LocalizeString("Decimal separator", this, 2018));
      // The binding below works by index, so the item order sets what each DecimalSeparatorIndex
      // value means: 0 is the period entry and 1 is the comma entry.
      m_ds_char_control = new DropDown
      {
        Items =
        {
          Localization.LocalizeString("'.' Period", this, 2019),
          Localization.LocalizeString("',' Comma", this, 2020)
        }
      };
      m_ds_char_control.SelectedIndexBinding.BindDataContext((StyleViewModel m) => m.DecimalSeparatorIndex);
      // Sets the period entry as the selection after the binding is attached.
      m_ds_char_control.SelectedIndex = 0;

      // These checkboxes are made by the NewCheckBox helper with false as the second argument, as
      // is the fixed-extension checkbox, unlike the plain CheckBox used for the horizontal-to-view
      // options.
      m_suppress_dimline1 = NewCheckBox(Localization.LocalizeString("Suppress dim line 1:", 1340), false);
      m_suppress_dimline1.BindDataContext(c => c.Checked, (StyleViewModel m) => m.SuppressDimLine1);
      m_suppress_dimline2 = NewCheckBox(Localization.LocalizeString("Suppress dim line 2:", 1341), false);
      m_suppress_dimline2.BindDataContext(c => c.Checked, (StyleViewModel m) => m.SuppressDimLine2);
      m_suppress_ext1 = NewCheckBox(Localization.LocalizeString("Suppress extension 1:", this, 1041), false);
      m_suppress_ext1.BindDataContext(c => c.Checked, (StyleViewModel m) => m.SuppressExtension1);
      m_suppress_ext2 = NewCheckBox(Localization.LocalizeString("Suppress extension 2:", this, 1042), false);
      m_suppress_ext2.BindDataContext(c => c.Checked, (StyleViewModel m) => m.SuppressExtension2);

      // Zero padding with the standard spacing, so the panel's edges are left to whatever contains
      // it.
      var table = new TableLayout();
      table.Spacing = StandardLayout.Spacing;
      table.Padding = new Padding(0);

      // Every row has three cells; an empty Label fills a column when a row has no control for it,
      // so the columns stay aligned across rows.
      table.Rows.Add(new TableRow(m_dim_location_label, m_dim_horizontal_to_view, new Label { Text = "" }));
      // The empty first cell puts the location and alignment lists under the control column, below
      // the header row that holds the label and the horizontal-to-view checkbox.
      table.Rows.Add(new TableRow(new Label { Text = "" }, m_dim_location_list, m_dim_alignment_list));
      table.Rows.Add(new TableRow(m_dimradial_location_label, m_dimradial_horizontal_to_view, new Label { Text = "" }));
      table.Rows.Add(new TableRow(new Label { Text = "" }, m_dimradial_location_list, m_dimradial_alignment_list));
      table.Rows.Add(new TableRow(m_dle_label, m_dimension_extend, new Label { Text = ""}));
      table.Rows.Add(new TableRow(m_exe_label, m_extension_extend, new Label { Text = ""}));
      table.Rows.Add(new TableRow(m_exo_label, m_extension_offset, new Label { Text = ""}));
      // The checkbox takes the label column here, so toggling it sits beside the stepper it
      // enables.
      table.Rows.Add(new TableRow(m_fixed_extension_check, m_fixed_extension_length_up_down, new Label { Text = ""}));
      table.Rows.Add(new TableRow(m_suppress_dimline1, m_suppress_dimline2, new Label { Text = "" }));
      table.Rows.Add(new TableRow(m_suppress_ext1, m_suppress_ext2, new Label { Text = "" }));
      table.Rows.Add(new TableRow(m_dli_label, m_baseline_spacing, new Label { Text = ""}));
      table.Rows.Add(new TableRow(m_cm_size_label, m_cm_size_up_down, new Label { Text = ""}));
      table.Rows.Add(new TableRow(m_cm_style_label, m_cm_style_control, new Label { Text = ""}));
      table.Rows.Add(new TableRow(m_ds_char_label, m_ds_char_control, new Label { Text = ""}));
      // A null row in an Eto TableLayout takes the leftover vertical space, which keeps the rows
      // above packed at the top.
      table.Rows.Add(null);
      Content = table;
    }
  }
}
