/*
 * Builds the leader settings panel for an annotation style, binding each control to a property of
 * the StyleViewModel supplied as the data context. All controls are created and bound first, then
 * placed row by row into a TableLayout that becomes the panel's Content. The vertical-attach and
 * text-alignment drop-downs are enabled through notLeaderHorizontalToView, so they follow the
 * "Horizontal to view" check box through the shared view model.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino;
using System.Linq;
using System.Text;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Annotations;

namespace Commands.UI.AnnotationStyles
{
  class LeaderPanel : StyleBasePanel
  {
    Label m_ldr_location_label;
    CheckBox m_ldr_horizontal_to_view;
    EnumDropDown<DimensionStyle.LeaderContentAngleStyle> m_ldr_alignment_list;
    EnumDropDown<TextVerticalAlignment> m_vert_align_control;

    Label m_curvetype_label;
    EnumDropDown<DimensionStyle.LeaderCurveStyle> m_curvetype_control;
    CheckBox m_has_landing_check;
    NumericUpDownWithUnitParsing m_landing_length_up_down;

    Label m_horizontal_alignment_label;

    public LeaderPanel() : base(true)
    {
      m_curvetype_label = NewEditControlLabel(Localization.LocalizeString("Curve type:", 1011));
      m_curvetype_control = new EnumDropDown<DimensionStyle.LeaderCurveStyle>()
      {
        GetText = s => StyleViewModel.LeaderCurveStyleDescriptions[s]
      };
      // Two-way binding: picking a curve type writes LeaderCurveStyle, and changes made to the
      // view model update the selection.
      m_curvetype_control.SelectedValueBinding.BindDataContext<StyleViewModel>((m) => m.LeaderCurveStyle, DualBindingMode.TwoWay);

      m_has_landing_check = NewCheckBox(Localization.LocalizeString("Landing:", 1012), false);
      m_has_landing_check.CheckedBinding.BindDataContext<StyleViewModel>((m) => m.LeaderHasLanding, DualBindingMode.TwoWay);
      m_landing_length_up_down = NewNumericStepper(3, 0.1, 0.0001);
      m_landing_length_up_down.MaximumDecimalPlaces = 6;
      m_landing_length_up_down.ValueBinding.BindDataContext<StyleViewModel>((m) => m.LeaderLandingLength, DualBindingMode.TwoWay);

      m_ldr_location_label = NewEditControlLabel(Localization.LocalizeString("Leader text:", 113));
    
      m_ldr_horizontal_to_view = new CheckBox();
      m_ldr_horizontal_to_view.Text = Localization.LocalizeString("Horizontal to view", 399);
      m_ldr_horizontal_to_view.BindDataContext((CheckBox c) => c.Checked, (StyleViewModel m) => m.LeaderHorizontalToView);

      // Blank label that fills the first column so the segmented button lines up under the other
      // edit controls.
      m_horizontal_alignment_label = NewEditControlLabel("");

      // The segments are Left, Center, Right and Auto, in that order, and only one can be selected
      // at a time.
      var leader_conent_angle = new SegmentedButton
      {
        Items =
            {
                CreateButtonSegmentedItem(ToggleButtonType.Left),
                CreateButtonSegmentedItem(ToggleButtonType.Center),
                CreateButtonSegmentedItem(ToggleButtonType.Right),
                new ButtonSegmentedItem { Text = Localization.GetString(LocalizationStringEnum.AutoControlCaption)}
            },
        SelectionMode = SegmentedSelectionMode.Single,
        Style = "nofocusnoborder"
      };
      // SelectedIndex maps by position, so LeaderHorizontalAlignmentIndex 0 is Left, 1 Center, 2
      // Right and 3 Auto.
      leader_conent_angle.BindDataContext((SegmentedButton c) => c.SelectedIndex, (StyleViewModel m) => m.LeaderHorizontalAlignmentIndex);

      var horiz_leader_row = new TableRow();
      horiz_leader_row.Cells.Add(m_horizontal_alignment_label);
      horiz_leader_row.Cells.Add(new TableLayout
      {
        Rows =
          {
            new TableRow
            {
              // In Eto a null cell is an empty cell that scales, so the trailing null takes the
              // spare width and the button keeps its natural size.
              Cells =
              {
                leader_conent_angle,
                null
              }
            }
          }
      });
      // Empty third cell so this row has the same three columns as the other rows.
      horiz_leader_row.Cells.Add(null);

      m_vert_align_control = new EnumDropDown<TextVerticalAlignment>();
      // Keeps the entries in enum declaration order instead of sorting them by their display text.
      m_vert_align_control.SortAlphabetically = false;
      m_vert_align_control.GetText = s => Names.LeaderAttachStyleDescriptions[s];
      m_vert_align_control.SelectedValueBinding.BindDataContext<StyleViewModel>((m) => m.LeaderAttachStyle, DualBindingMode.TwoWay);
      m_vert_align_control.BindDataContext((EnumDropDown<TextVerticalAlignment> c) => c.Enabled, (StyleViewModel m) => m.notLeaderHorizontalToView);


      m_ldr_alignment_list = new EnumDropDown<DimensionStyle.LeaderContentAngleStyle>()
      {
        GetText = s => StyleViewModel.LeaderContentAlignmentDescriptions[s],
      };
      // Filters the list so that only Horizontal and Aligned are offered; every other
      // LeaderContentAngleStyle value is left out.
      m_ldr_alignment_list.AddValue += (s, e) => 
      {
        e.ShouldAdd = e.Value == DimensionStyle.LeaderContentAngleStyle.Horizontal ||
                      e.Value == DimensionStyle.LeaderContentAngleStyle.Aligned;
      };
      m_ldr_alignment_list.SelectedValueBinding.BindDataContext<StyleViewModel>((m) => m.LeaderTextAlignment, DualBindingMode.TwoWay);
      m_ldr_alignment_list.BindDataContext((EnumDropDown<DimensionStyle.LeaderContentAngleStyle> c) => c.Enabled, (StyleViewModel m) => m.notLeaderHorizontalToView);

      // Rows use three columns: a label, the edit control, then a spacer or extra control.
      TableLayout panelLayout = new TableLayout();
      panelLayout.Spacing = StandardLayout.Spacing;
      panelLayout.Padding = new Padding(0);

      panelLayout.Rows.Add(new TableRow(new TableCell[] { m_curvetype_label, m_curvetype_control, null }));
      panelLayout.Rows.Add(new TableRow(new TableCell[] { m_has_landing_check, m_landing_length_up_down, null }));
      panelLayout.Rows.Add(new TableRow(new TableCell[] { m_ldr_location_label, m_ldr_horizontal_to_view, new Label() { Text = ""} }));
      panelLayout.Rows.Add(horiz_leader_row);
      // Vertical attach and text alignment share one row under the "Leader text:" heading, both
      // disabled while leaders are horizontal to view.
      panelLayout.Rows.Add(new TableRow(new Label() { Text = "" }, m_vert_align_control, m_ldr_alignment_list));
      // A null row takes the leftover height, so the rows stay at the top of the panel.
      panelLayout.Rows.Add(null);
      Content = panelLayout;
    }
  }
}
