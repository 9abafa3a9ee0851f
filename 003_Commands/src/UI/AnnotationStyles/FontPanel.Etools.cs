/*
 * Builds the font, text height, text gap, draw-forward and mask section of an annotation style
 * editor. The controls hold no values of their own: each one binds through the data context to a
 * StyleViewModel property, so edits reach whatever model is set as DataContext.
 * InitializeComponents creates the controls and nests them in TableLayouts. CreateFormatButtons
 * supplies the bold, italic and underline toggles. CreateMaskControls assigns the three mask
 * fields while building its rows. A final null row takes up the spare vertical space.
 */
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI.AnnotationStyles
{
  internal class FontPanel : StyleBasePanel
  {
    DropDown m_font_drop_down;
    NumericUpDownWithUnitParsing m_height_up_down;
    NumericUpDownWithUnitParsing m_gap_up_down;
    CheckBox m_draw_forward_check;
    NumericUpDownWithUnitParsing m_mask_offset;
    DropDown m_mask_type_dropdown;
    ColorPicker m_mask_color_button;

    public FontPanel() : base(true/*text editing styles*/)
    {
      InitializeComponents();
    }

    private void InitializeComponents()
    {
      // QuartetName serves as both key and display text, so the FontName binding below selects an
      // item by matching its string against quartet names.
      m_font_drop_down = new DropDown
      {
        ItemKeyBinding = Binding.Delegate<FontQuartet, string>(f => f.QuartetName),
        ItemTextBinding = Binding.Delegate<FontQuartet, string>(f => f.QuartetName)
      };
      m_font_drop_down.FormatItem += (s, e) => AnnotationPanel.FormatFontDropDownItems(e, m_font_drop_down);
      // The list of items comes from the model's FontQuartets collection rather than being filled
      // here.
      m_font_drop_down.BindDataContext(d => d.DataStore, (StyleViewModel m) => m.FontQuartets, DualBindingMode.TwoWay);
      m_font_drop_down.SelectedKeyBinding.BindDataContext<StyleViewModel>(m => m.FontName);

      // A MinValue of .0001 keeps the height above zero, and four decimal places are enough to
      // show that smallest value.
      m_height_up_down = new NumericUpDownWithUnitParsing(true) { DecimalPlaces = 4, Increment = .1, MinValue = .0001 };
      m_height_up_down.ValueBinding.BindDataContext<StyleViewModel>(m => m.TextHeight);

      m_gap_up_down = NewNumericStepper(3, .1);
      // This allows typed gap values with up to six decimals, more than the stepper otherwise
      // shows.
      m_gap_up_down.MaximumDecimalPlaces = 6;
      m_gap_up_down.BindDataContext((c => c.Value), (StyleViewModel m) => m.TextGap);

      m_draw_forward_check = NewCheckBox(Localization.LocalizeString("Text reads forward when viewed from behind", 397));
      m_draw_forward_check.CheckedBinding.BindDataContext<StyleViewModel>(m => m.DrawForward);

      // generate table rows

     Label font_label = NewEditControlLabel(Localization.LocalizeString("Font:", this, 1055));
      // The height and gap rows go into this same table, so their labels and editors line up in
      // the font row's columns.
      TableLayout fontTblLayout = WrapControlsInTableLayout(
                              font_label, m_font_drop_down, CreateFormatButtons());

      fontTblLayout.Rows.Add(new TableRow(NewEditControlLabel(Localization.LocalizeString("Height:", this, 1056)), 
                                          m_height_up_down, null));

      fontTblLayout.Rows.Add(new TableRow(NewEditControlLabel(Localization.LocalizeString("Text gap:", 1051)),
                                          m_gap_up_down, null));

      // The trailing null cell takes the spare width, so the font table keeps its natural size at
      // the left.
      TableLayout tl_first_layout = WrapControlsInTableLayout(fontTblLayout, null);

      // create TableLayout after all controls have been set
      TableLayout tl_layout = new TableLayout();
      tl_layout.Padding = new Padding(0);
      tl_layout.Spacing = StandardLayout.Spacing;
      tl_layout.Rows.Add(tl_first_layout);

      tl_layout.Rows.Add(new TableRow(m_draw_forward_check, null));
      tl_layout.Rows.Add(CreateMaskControls());
      //final empty row to push everything up (fill vertical whitespace)
      tl_layout.Rows.Add(null);

      Content = tl_layout;
    } // end InitializeComponents

    TableLayout CreateFormatButtons()
    {
      // Bold and italic are enabled only while the model reports that the current font can change
      // them. Underline has no Enabled binding, so it stays enabled for any font.
      var bold_button = new ToggleButton { Image = AnnotationPanel.GetImage(ToggleButtonType.FontBold), Style = "noborder" };
      bold_button.BindDataContext(c => c.Checked, (StyleViewModel m) => m.FontBold);
      bold_button.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsBoldChangeable);

      var italic_button = new ToggleButton { Image = AnnotationPanel.GetImage(ToggleButtonType.FontItalic), Style = "noborder" };
      italic_button.BindDataContext(c => c.Checked, (StyleViewModel m) => m.FontItalic);
      italic_button.BindDataContext(c => c.Enabled, (StyleViewModel m) => m.IsItalicChangeable);

      var underline_button = new ToggleButton { Image = AnnotationPanel.GetImage(ToggleButtonType.FontUnderlined), Style = "noborder" };
      underline_button.BindDataContext(c => c.Checked, (StyleViewModel m) => m.FontUnderlined);

      var obj = WrapControlsInTableLayout(bold_button, italic_button, underline_button, null);
      obj.Rows.Add(null); //empty row to fix alignment change of tablerow content
      return obj;
    }

    TableLayout CreateMaskControls()
    {
      m_mask_type_dropdown = new DropDown();
      // The mask type is tracked by index, so SelectedMaskTypeIndex must follow the order of
      // MaskTypeList.
      m_mask_type_dropdown.BindDataContext(c => c.DataStore, (StyleViewModel m) => m.MaskTypeList, DualBindingMode.TwoWay);
      m_mask_type_dropdown.SelectedIndexBinding.BindDataContext<StyleViewModel>(m => m.SelectedMaskTypeIndex);
      m_mask_type_dropdown.Width = StylePanel.EditWidth;

      m_mask_color_button = new ColorPicker();
      m_mask_color_button.BindDataContext(c => c.Value, (StyleViewModel m) => m.EtoMaskColor);
      // The colour picker is shown only while the model reports that the selected mask type uses a
      // colour.
      m_mask_color_button.BindDataContext(c => c.Visible, (StyleViewModel m) => m.MaskTypeIsMaskColor, DualBindingMode.TwoWay);

      var mask_margins_label = NewEditControlLabel(Localization.LocalizeString("Mask margins:", 1058));
      m_mask_offset = NewNumericStepper(3, .1);
      m_mask_offset.MaximumDecimalPlaces = 6;
      // A MinValue of 0 stops negative mask margins, unlike the gap stepper, which sets no
      // minimum.
      m_mask_offset.MinValue = 0;
      m_mask_offset.ValueBinding.BindDataContext<StyleViewModel>(m => m.MaskOffset);

      var mask_frame_around_text_label = new Label { Text = Localization.LocalizeString("Frame around text:", 2001) };
      EnumDropDown<DimensionStyle.MaskFrame> mask_frame_dropdown = new EnumDropDown<DimensionStyle.MaskFrame>()
      {
        GetText = e => Rhino.UI.Annotations.Names.MaskFrames.SingleOrDefault(kvp => kvp.Key == e).Value ?? ""
      };
      mask_frame_dropdown.BindDataContext(c => c.SelectedValue, (StyleViewModel m) => m.SelectedMaskFrame);

      // The label is padded with one space per character of the margins label. In English, "Mask
      // margins:" has 13 characters, so "Mask:" gets 13 trailing spaces.
      Label mask_label = NewEditControlLabel(Localization.LocalizeString("Mask:", 1074) + new string(' ', mask_margins_label.Text.Length));
      TableLayout tbl_layout = WrapControlsInTableLayout(mask_label, m_mask_type_dropdown, m_mask_color_button, null);
      // The empty string cells are placeholders in the colour picker's column, so every row keeps
      // the four-cell shape of the first row.
      tbl_layout.Rows.Add(new TableRow(mask_margins_label, m_mask_offset, "", null));
      tbl_layout.Rows.Add(new TableRow(mask_frame_around_text_label, mask_frame_dropdown, "", null));
      return tbl_layout;
    }
  }
}
