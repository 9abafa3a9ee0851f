/*
 * Builds the text layout section of an annotation style editor: horizontal and vertical alignment,
 * text fit, horizontal-to-view, kerning and line spacing. Everything is built in the constructor,
 * and each control binds through the data context to a StyleViewModel property. Each row is
 * wrapped in its own TableLayout, so column widths are not shared between rows. A final null row
 * takes up the spare vertical space.
 */
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI.AnnotationStyles
{
  internal class TextPanel : StyleBasePanel
  {
    CheckBox m_horizontal_to_view;

    public TextPanel() : base(true/*text editing styles*/)
    {
      m_horizontal_to_view = new CheckBox { Text = Localization.LocalizeString("Horizontal to view", 398) };
      m_horizontal_to_view.BindDataContext(c => c.Checked, (StyleViewModel m) => m.TextHorizontalToView);

      var kerning_check = new CheckBox { Text = Localization.LocalizeString("Kerning", 2992) };
      kerning_check.BindDataContext(c => c.Checked, (StyleViewModel m) => m.Kerning);

      var line_space_label = new Label { Text = Localization.LocalizeString("Line space scale:", 2993), VerticalAlignment = VerticalAlignment.Center };
      // A minimum of 0 rejects negative scales. With two decimals and a .1 step, stepping up from
      // 1.00 gives 1.10.
      var line_space_up_down = new NumericUpDownWithUnitParsing(true) { DecimalPlaces = 2, Increment = .1, MinValue = 0 };
      line_space_up_down.ValueBinding.BindDataContext<StyleViewModel>(m => m.LineSpaceScale);

      //somewhat like AnnotationExtension.GetTextHorzAlignButtonsLayout, but datacontext magic is used
      var text_align_h_button = new SegmentedButton();
      // The order of the segments is the index stored in TextHorizontalAlignmentIndex: 0 is left,
      // 1 center, 2 right and 3 justified. Reordering these Add calls changes what a stored index
      // means.
      text_align_h_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignHLeft));
      text_align_h_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignHCenter));
      text_align_h_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignHRight));
      text_align_h_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignHJustified));
      // Single mode allows at most one selected segment, so SelectedIndex can describe the whole
      // state.
      text_align_h_button.SelectionMode = SegmentedSelectionMode.Single;
      text_align_h_button.Style = "nofocusnoborder";
      text_align_h_button.BindDataContext(c => c.SelectedIndex, (StyleViewModel m) => m.TextHorizontalAlignmentIndex);

      var text_align_v_button = new SegmentedButton();
      // As with the horizontal group, order sets the index: 0 is top, 1 center and 2 bottom.
      text_align_v_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignVTop));
      text_align_v_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignVCenter));
      text_align_v_button.Items.Add(CreateButtonSegmentedItem(Rhino.UI.Controls.ToggleButtonType.AlignVBottom));
      text_align_v_button.SelectionMode = SegmentedSelectionMode.Single;
      text_align_v_button.Style = "nofocusnoborder";
      text_align_v_button.BindDataContext(c => c.SelectedIndex, (StyleViewModel m) => m.TextVerticalAlignmentIndex);

      var fit_text_label = new Label { Text = Localization.LocalizeString("Fit text:", 1895), VerticalAlignment = VerticalAlignment.Center };
      var fit_text_dropdown = new EnumDropDown<DimensionStyle.TextFit>()
      {
        GetText = v => StyleViewModel.FixTextDescriptions.SingleOrDefault(kvp => kvp.Key == v).Value ?? ""
      };
      fit_text_dropdown.SelectedValueBinding.BindDataContext<StyleViewModel>(m => m.FitText);

      TableRow first_row = new TableRow();
      first_row.Cells.Add(NewEditControlLabel(Localization.LocalizeString("Text alignment:", 1260)));
      first_row.Cells.Add(new TableLayout
      {
        Rows = { new TableRow
          {
            // The blank strings become fixed-width spacer cells between the two button groups. The
            // trailing null takes the rest of the width.
            Cells = { text_align_h_button, "      ", text_align_v_button, "      ", null }
          }
        }
      });
      first_row.Cells.Add(null);
      TableLayout tl_layout = new TableLayout();
      tl_layout.Padding = new Padding(0);
      tl_layout.Spacing = StandardLayout.Spacing;
      // Giving each row its own layout means, for example, that a wide fit text label does not
      // push out the alignment row's columns.
      tl_layout.Rows.Add(new TableLayout(first_row));
      tl_layout.Rows.Add(new TableLayout(new TableRow
      {
        Cells = { fit_text_label, fit_text_dropdown, null }
      }));
      // Each checkbox is followed by a null cell, which takes the spare width so the checkbox
      // keeps its natural size.
      tl_layout.Rows.Add(new TableLayout(new TableRow(m_horizontal_to_view, null)));
      tl_layout.Rows.Add(new TableLayout(new TableRow(kerning_check, null)));
      tl_layout.Rows.Add(new TableLayout(new TableRow
      {
        Cells = { line_space_label, line_space_up_down, null }
      }));
      //final empty row to push everything up (fill vertical whitespace)
      tl_layout.Rows.Add(null);

      Content = tl_layout;
    } // end ctor
  }
}
