/*
 * Builds the Eto panel for the length-unit settings of an annotation style. It covers the primary
 * units, the optional alternate units and fraction stacking. Each control is bound through the
 * data context to a StyleViewModel, so values live in the view model and the panel only builds and
 * arranges controls. All construction happens in InitializeComponents, called from the
 * constructor. The enabled state of the alternate-unit controls follows AltUnitsDisplay, and a
 * CheckedChanged handler on the alternate-units checkbox re-reads the bindings that would not
 * refresh themselves. The layout runs primary rows, a spacer, alternate rows, another spacer, then
 * the stacking rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Eto.Forms;
using Eto.Drawing;
using Rhino;
using Rhino.DocObjects;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.UI.Controls;
using Rhino.UI;
using Rhino.UI.Annotations;
using static Rhino.DocObjects.DimensionStyle;
using Rhino.Runtime;

namespace Commands.UI.AnnotationStyles
{
    /// <summary>
    /// Most fields are used only during construction, but the alternate zero-suppression label and
    /// dropdown and the below-line checkbox must be fields, because the checkbox handler reads them
    /// after InitializeComponents has finished.
    /// </summary>
    class LengthUnitsPanel : StyleBasePanel
    {
        Label m_lin_units_label;
        Label m_lin_res_label;
        DropDown m_lin_resolution_list;
        Label m_lin_round_label;
        NumericUpDownWithUnitParsing m_lin_round_edit;
        Label m_lin_prefix_label;
        TextBox m_lin_prefix_edit;
        Label m_lin_suffix_label;
        TextBox m_lin_suffix_edit;
        Label m_lin_zero_label;
        DropDown m_lin_zero_suppression_control;
        Label m_alt_lin_res_label;
        DropDown m_alt_lin_resolution_list;
        Label m_alt_lin_zero_label;
        DropDown m_alt_lin_zero_suppression_control;
        CheckBox m_use_alt_units;
        Label m_alt_lin_units_label;
        Label m_alt_lin_round_label;
        NumericUpDownWithUnitParsing m_alt_lin_round_edit;
        Label m_alt_lin_prefix_label;
        TextBox m_alt_lin_prefix_edit;
        Label m_alt_lin_suffix_label;
        TextBox m_alt_lin_suffix_edit;
        CheckBox m_alt_below_line;
        Label m_stack_display_formats_label;
        DropDown m_stack_display_formats_control;
        Label m_stack_height_scale_label;
        NumericUpDownWithUnitParsing m_stack_height_scale_control;
        
        /// <summary>
        /// Every control and binding is created here, so the bindings resolve against whatever
        /// DataContext the panel later receives.
        /// </summary>
        public LengthUnitsPanel(RhinoDoc rhino_doc) : base(true)
        {
            InitializeComponents(rhino_doc);
        }

        /// <summary>
        /// Gives a dropdown with the shared width only; the caller supplies its items, key and text
        /// bindings.
        /// </summary>
        DropDown CreateDropDown()
        {
            return new DropDown
            {
                Width = DropDownWidth
            };

        }
        /// <summary>
        /// One width for every dropdown, including the unit, resolution and stacking lists, keeps
        /// them aligned in the value column.
        /// </summary>
        int DropDownWidth => 175;

        protected void InitializeComponents(RhinoDoc rhino_doc)
        {

            m_lin_units_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Units - formats:", 1015));

            // Items are DimensionLengthDisplayInfo objects: the key is DimensionLengthDisplayName
            // and the visible text is LocalizedDescription.
            var primaryDropDown = new DropDown
            {
                Width = DropDownWidth,
                ItemKeyBinding = Binding.Delegate<DimensionLengthDisplayInfo, string>(lu => lu.DimensionLengthDisplayName),
                ItemTextBinding = Binding.Delegate<DimensionLengthDisplayInfo, string>(lu => lu.LocalizedDescription)
            };
            primaryDropDown.BindDataContext<DropDown, StyleViewModel, IEnumerable<object>>(c => c.DataStore, m => m.DimensionLengthDisplayInfos, DualBindingMode.TwoWay);
            // SelectedKey is bound, so PrimaryDimensionLengthDisplay receives the display-name
            // string of the chosen item, not the info object itself.
            primaryDropDown.SelectedKeyBinding.BindDataContext<StyleViewModel>(m => m.PrimaryDimensionLengthDisplay);

            // The trailing null adds an empty cell at the end of the row, so the label and
            // dropdown keep their own widths instead of stretching.
            TableRow hide_lin_table_row = new TableRow(m_lin_units_label, primaryDropDown, null);

            var lin_factor_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Length factor:", 1503));
            var lin_factor_edit = NewNumericStepper(5, .1, 0d);
            lin_factor_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.LengthFactor);

            TableRow hide_lin_factor = new TableRow(lin_factor_label, lin_factor_edit, null);

            m_lin_res_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Linear resolution:", this, 1018));
            m_lin_resolution_list = CreateDropDown();
            m_lin_resolution_list.BindDataContext<DropDown, StyleViewModel, IEnumerable<object>>(c => c.DataStore, m => m.PrimaryLinearResolutions, DualBindingMode.TwoWay);
            // This binds SelectedIndex rather than a key, so LengthResolution is a position in
            // PrimaryLinearResolutions; reordering that list changes which resolution a stored
            // index means.
            m_lin_resolution_list.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.LengthResolution);
            TableRow hide_lin_res = new TableRow(m_lin_res_label, m_lin_resolution_list, null);

            m_lin_round_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Round off:", this, 1019));
            m_lin_round_edit = NewNumericStepper(5, .1);
            m_lin_round_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.LengthRoundOff);
            TableRow hide_lin_round_table = new TableRow(m_lin_round_label, m_lin_round_edit, null);

            m_lin_prefix_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Prefix:", this, 1020));
            m_lin_prefix_edit = new TextBox();
            m_lin_prefix_edit.BindDataContext((TextBox p) => p.Text, (StyleViewModel m) => m.Prefix, DualBindingMode.TwoWay);
            TableRow hide_lin_prefix_table = new TableRow(m_lin_prefix_label, m_lin_prefix_edit, null);

            m_lin_suffix_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Suffix:", this, 1021));
            m_lin_suffix_edit = new TextBox();
            m_lin_suffix_edit.BindDataContext((TextBox s) => s.Text, (StyleViewModel m) => m.Suffix, DualBindingMode.TwoWay);
            TableRow hide_lin_suffix_table = new TableRow(m_lin_suffix_label, m_lin_suffix_edit, null);

            m_lin_zero_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Zero suppression:", this, 1022));
            // The label and the dropdown bind Enabled to the same view-model flag, so they grey
            // out together for display formats that cannot be zero-suppressed.
            m_lin_zero_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.PrimaryDimensionLengthDisplayCanBeZeroSuppressed, DualBindingMode.TwoWay);
            m_lin_zero_suppression_control = CreateDropDown();
            m_lin_zero_suppression_control.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.PrimaryDimensionLengthDisplayCanBeZeroSuppressed, DualBindingMode.TwoWay);
            m_lin_zero_suppression_control.BindDataContext<DropDown, StyleViewModel, IEnumerable<object>>(c => c.DataStore, m => m.ZeroSuppressionOptions, DualBindingMode.TwoWay);
            // Options are matched by their Id string: SelectedKey below carries the Id into
            // LengthSuppressionOption, while Description is only the text shown.
            m_lin_zero_suppression_control.ItemKeyBinding = Binding.Delegate<StyleViewModel.ZeroSuppressionOption, string>(so => so.Id);
            m_lin_zero_suppression_control.ItemTextBinding = Binding.Delegate<StyleViewModel.ZeroSuppressionOption, string>(so => so.Description);
            m_lin_zero_suppression_control.BindDataContext((DropDown c) => c.SelectedKey, (StyleViewModel m) => m.LengthSuppressionOption, DualBindingMode.TwoWay);
            TableRow hide_lin_zero_table = new TableRow(m_lin_zero_label, m_lin_zero_suppression_control, null);

            // Created here, ahead of the checkbox, because the checkbox handler captures these
            // controls; their bindings are attached further down, next to the other alternate-unit
            // rows.
            m_alt_lin_zero_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Zero suppression:", this, 1023));
            m_alt_lin_zero_suppression_control = CreateDropDown();

            m_use_alt_units = NewCheckBox(Rhino.UI.Localization.LocalizeString("Use alternate units:", this, 1024));
            m_use_alt_units.CheckedBinding.BindDataContext((StyleViewModel m) => m.AltUnitsDisplay);
            // Pulls current view-model values back into controls whose enabled state depends on
            // the checkbox indirectly. The zero-suppression pair reads a combined flag, and the
            // below-line checkbox uses a delegate binding that raises no change notice of its own.
            // m_alt_below_line is assigned later in InitializeComponents; that is fine because the
            // handler only reads the field when the checkbox changes.
            m_use_alt_units.CheckedChanged += (o, ea) =>
            {
                m_alt_lin_zero_label.UpdateBindings(BindingUpdateMode.Destination);
                m_alt_lin_zero_suppression_control.UpdateBindings(BindingUpdateMode.Destination);
                m_alt_below_line.UpdateBindings(BindingUpdateMode.Destination);
            };

            m_alt_lin_units_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Units - formats:", 1016));
            // Each alternate-unit label and control binds Enabled to AltUnitsDisplay, so clearing
            // the checkbox greys out the whole group while keeping its values.
            m_alt_lin_units_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);

            var altDropDown = new DropDown
            {
                Width = DropDownWidth,
                ItemKeyBinding = Binding.Delegate<DimensionLengthDisplayInfo, string>(lu => lu.DimensionLengthDisplayName),
                ItemTextBinding = Binding.Delegate<DimensionLengthDisplayInfo, string>(lu => lu.LocalizedDescription)
            };
            // Uses the same DimensionLengthDisplayInfos source as the primary dropdown, but its
            // selection goes to AltDimensionLengthDisplay, so the two choices are independent.
            altDropDown.BindDataContext<DropDown, StyleViewModel, IEnumerable<object>>(c => c.DataStore, m => m.DimensionLengthDisplayInfos, DualBindingMode.TwoWay);
            altDropDown.SelectedKeyBinding.BindDataContext<StyleViewModel>(m => m.AltDimensionLengthDisplay);
            altDropDown.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);

            TableRow show_alt_lin_table_row = new TableRow(m_alt_lin_units_label, altDropDown, null);

            var lin_alt_factor_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Length factor:", 1504));
            lin_alt_factor_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);


            var lin_alt_factor_edit = NewNumericStepper(5, .1, 0d);
            lin_alt_factor_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.AltLengthFactor);
            lin_alt_factor_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);

            TableRow show_lin_alt_factor = new TableRow(lin_alt_factor_label, lin_alt_factor_edit, null);

            m_alt_lin_res_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Linear resolution:", this, 1029));
            m_alt_lin_res_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_resolution_list = CreateDropDown();
            m_alt_lin_resolution_list.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_resolution_list.BindDataContext<DropDown, StyleViewModel, IEnumerable<object>>(c => c.DataStore, m => m.AlternateLinearResolutions, DualBindingMode.TwoWay);
            // Like the primary resolution, AltLengthResolution is an index, here into
            // AlternateLinearResolutions.
            m_alt_lin_resolution_list.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.AltLengthResolution);
            TableRow show_alt_lin_res = new TableRow(m_alt_lin_res_label, m_alt_lin_resolution_list, null);

            m_alt_lin_round_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Round off:", this, 1030));
            m_alt_lin_round_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_round_edit = NewNumericStepper(4, .1);
            m_alt_lin_round_edit.ValueBinding.BindDataContext<StyleViewModel>(m => m.AltLengthRoundOff);
            m_alt_lin_round_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            TableRow show_alt_lin_round_table = new TableRow(m_alt_lin_round_label, m_alt_lin_round_edit, null);

            m_alt_lin_prefix_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Prefix:", this, 1031));
            m_alt_lin_prefix_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_prefix_edit = new TextBox();
            m_alt_lin_prefix_edit.BindDataContext((TextBox p) => p.Text, (StyleViewModel m) => m.AltPrefix, DualBindingMode.TwoWay);
            m_alt_lin_prefix_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            TableRow show_alt_lin_prefix_table = new TableRow(m_alt_lin_prefix_label, m_alt_lin_prefix_edit, null);

            m_alt_lin_suffix_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Suffix:", this, 1032));
            m_alt_lin_suffix_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_suffix_edit = new TextBox();
            m_alt_lin_suffix_edit.BindDataContext((TextBox s) => s.Text, (StyleViewModel m) => m.AltSuffix, DualBindingMode.TwoWay);
            m_alt_lin_suffix_edit.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltUnitsDisplay, DualBindingMode.TwoWay);
            TableRow show_alt_lin_suffix_table = new TableRow(m_alt_lin_suffix_label, m_alt_lin_suffix_edit, null);

            // Enabled needs both conditions in one view-model flag: alternate units are on and the
            // alternate display format allows zero suppression. Turning alternate units off
            // therefore disables these rows even for a format that supports suppression.
            m_alt_lin_zero_label.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltDimensionLengthDisplayCanBeZeroSuppressedAntAltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_zero_suppression_control.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.AltDimensionLengthDisplayCanBeZeroSuppressedAntAltUnitsDisplay, DualBindingMode.TwoWay);
            m_alt_lin_zero_suppression_control.BindDataContext<DropDown, StyleViewModel, IEnumerable<object>>(c => c.DataStore, m => m.AltZeroSuppressionOptions, DualBindingMode.TwoWay);
            m_alt_lin_zero_suppression_control.ItemKeyBinding = Binding.Delegate<StyleViewModel.ZeroSuppressionOption, string>(so => so.Id);
            m_alt_lin_zero_suppression_control.ItemTextBinding = Binding.Delegate<StyleViewModel.ZeroSuppressionOption, string>(so => so.Description);
            // The alternate option list and selected Id are separate from the primary ones, so
            // each unit system keeps its own suppression setting.
            m_alt_lin_zero_suppression_control.BindDataContext((DropDown c) => c.SelectedKey, (StyleViewModel m) => m.LengthAlternateSuppressionOption, DualBindingMode.TwoWay);

            TableRow show_alt_lin_zero_table = new TableRow(m_alt_lin_zero_label, m_alt_lin_zero_suppression_control, null);

            m_alt_below_line = NewCheckBox(Rhino.UI.Localization.LocalizeString("Alternate units below", this, 171));
            m_alt_below_line.CheckedBinding.BindDataContext((StyleViewModel m) => m.AlternateBelowLine);
            // A one-way delegate binding: the checkbox cannot write Enabled back, and the
            // CheckedChanged handler above is what refreshes it when alternate units are toggled.
            m_alt_below_line.BindDataContext(c => c.Enabled, Binding.Delegate((StyleViewModel m) => m.AltUnitsDisplay));
            // The checkbox fills the label column and the null leaves the value column empty, so
            // its own caption stands in for a separate label.
            TableRow show_alt_below_line = new TableRow(m_alt_below_line, null);

            m_stack_display_formats_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Fraction stacking format:", this, 1033));
            // Items are KeyValuePair<StackDisplayFormat, string> pairs from
            // StackFormatDict.DisplayFormats, set directly rather than bound. The pair value is
            // the shown text, and the enum key is turned into its name string because SelectedKey
            // works with strings.
            m_stack_display_formats_control = new DropDown
            {
                Width = DropDownWidth,
                ItemTextBinding = Binding.Property<KeyValuePair<StackDisplayFormat, string>, string>(f => f.Value),
                ItemKeyBinding = Binding.Property<KeyValuePair<StackDisplayFormat, string>, StackDisplayFormat>(f => f.Key)
                    .Convert<string>(f => f.ToString()),
                DataStore = StackFormatDict.DisplayFormats.Cast<object>()
            };
            // Converts between the string key and the enum in both directions: a selected key
            // string goes through Enum.Parse to a StackDisplayFormat stored in StackFormat, and
            // the stored enum goes back through ToString to find the item. Null passes through
            // unchanged both ways. Enum.Parse succeeds on every selection because each key was
            // itself produced by the enum's ToString.
            m_stack_display_formats_control.SelectedKeyBinding
                .Convert<object>(f => f == null ? null : Enum.Parse(typeof(StackDisplayFormat), f), e => e == null ? null : e.ToString())
                .BindDataContext((StyleViewModel m) => m.StackFormat);
            TableRow show_stack_display_formats = new TableRow(m_stack_display_formats_label, m_stack_display_formats_control);

            m_stack_height_scale_label = NewEditControlLabel(Rhino.UI.Localization.LocalizeString("Stack height scale:", 1064));
            m_stack_height_scale_control = NewNumericStepper(2, 10, 1, 100);
            // The stepper shows a percentage while StackHeightScale holds a fraction. Entering 70
            // stores 70 / 100.0 = 0.7, and a stored 0.7 displays as 0.7 * 100.0 = 70.
            m_stack_height_scale_control.ValueBinding
                .Convert(d => d / 100.0, d => d * 100.0)
                .BindDataContext((StyleViewModel m) => m.StackHeightScale);

            // A nested one-row table puts the percent sign directly after the stepper, and the
            // stepper's cell is marked to scale so it takes the spare width. On Windows a space is
            // placed before the percent text; elsewhere it follows the number directly.
            var stack_height_row = new TableRow(m_stack_height_scale_label, new TableLayout
            {
                Rows =
                {
                    new TableRow(new TableCell(m_stack_height_scale_control, true),
                        new Label { Text = (HostUtils.RunningOnWindows?" ":"")+Rhino.UI.Localization.LocalizeString("%", 1586), VerticalAlignment = VerticalAlignment.Top }
                    )
                }
            }, null);

            // Zero padding with the standard spacing lets the panel sit flush in its host while
            // the rows stay evenly spaced.
            var l1 = new TableLayout()
            {
                Spacing = StandardLayout.Spacing,
                Padding = new Padding(0)
            };

            // Rows are added in the order they appear on screen, so moving an Add call moves that
            // setting in the panel.
            l1.Rows.Add(hide_lin_table_row);
            l1.Rows.Add(hide_lin_factor);
            l1.Rows.Add(hide_lin_res);
            l1.Rows.Add(hide_lin_round_table);
            l1.Rows.Add(hide_lin_prefix_table);
            l1.Rows.Add(hide_lin_suffix_table);
            l1.Rows.Add(hide_lin_zero_table);
            // An empty label 20 units high stands in as vertical space between the primary and
            // alternate groups.
            l1.Rows.Add(new TableRow(new Label { Text = "", Height=20 }) ); //space

            // The alternate-units checkbox heads its group in the label column, above the
            // alternate rows whose enabled state it drives.
            l1.Rows.Add(new TableRow(m_use_alt_units, null));
            l1.Rows.Add(show_alt_lin_table_row);
            l1.Rows.Add(show_lin_alt_factor);
            l1.Rows.Add(show_alt_lin_res);
            l1.Rows.Add(show_alt_lin_round_table);
            l1.Rows.Add(show_alt_lin_prefix_table);
            l1.Rows.Add(show_alt_lin_suffix_table);
            l1.Rows.Add(show_alt_lin_zero_table);
            l1.Rows.Add(show_alt_below_line);
            // A second spacer separates the alternate-unit group from the fraction-stacking
            // settings.
            l1.Rows.Add(new TableRow(new Label { Text = "", Height = 20 }) ); //space

            
            l1.Rows.Add(show_stack_display_formats);
            l1.Rows.Add(stack_height_row);
            
            // Content is assigned only after every row has been added, so the panel shows the
            // finished layout.
            Content = l1;
        }
    }
}
