/*
 * Builds the panel shown inside the aspect-ratio command dialog. It has a ratio field bound to the
 * view model, a step-size control that sets that field's increment, and a button that picks a face
 * to read its ratio. Border-only and copy check boxes appear only in extract-type modes. The panel
 * reaches the view model only through its DataContext, so the bindings and handlers do nothing
 * until that is set.
 */
using System.Linq;
using Eto.Forms;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Eto.Drawing;

namespace Commands.Commands
{
  class ExtractMeshFacesByAspectRatioDlg : Panel
  {
    readonly CheckBox m_border_only_check;
    readonly CheckBox m_make_copy_box;
    public ExtractMeshFacesByAspectRatioDlg(CommandMode mode, double startingIncrement)
    {
      // Seeded with the starting increment passed by the view model. Any change to it is copied
      // into the ratio field's Increment below.
      var increment_edit = new NumericUpDownByOrderOfMagnitude();
      increment_edit.SetBaseValue(startingIncrement);

      var ratio_edit = new NumericUpDownWithUnitParsing(true);
      // Bound to the view model's AspectRatio, so an edit here goes through its change
      // notification and refreshes the highlighted faces.
      ratio_edit.ValueBinding.BindDataContext<ExtractMeshFacesByAspectRatioViewModel>(m => m.AspectRatio);
      ratio_edit.DecimalPlaces = 6;
      // The field refuses ratios below zero.
      ratio_edit.MinValue = 0.0;
      ratio_edit.Increment = increment_edit.Value;
      increment_edit.ValueChanged += (sender, args) =>
      {
        ratio_edit.Increment = increment_edit.Value;
      };

      var select_face_button = new Button();
      select_face_button.Text = Localization.LocalizeString("Select aspect ratio from face", 333);
      select_face_button.Click += (sender, e) => { this.PushPickButton((s, e2) => { SelectFaceAspectRatio(); }); };

      var spacing = RhinoLayout.Spacing();
      TableLayout row_layout = new TableLayout
      {
        Spacing = spacing,
        Rows = 
        {
          new TableRow(
            new Label { Text = Localization.LocalizeString("Aspect ratio", 431), VerticalAlignment = VerticalAlignment.Center },
            new TableCell(ratio_edit,true),
            new Label {Text=Localization.LocalizeString("to 1", 284), VerticalAlignment = VerticalAlignment.Center},
            select_face_button
          ),
          new TableRow(
            new Label { Text = Localization.LocalizeString("Increment", 432), VerticalAlignment = VerticalAlignment.Center },
            increment_edit,
            new TableCell(),
            new TableCell()
          )
        }
      };

      TableLayout option_buttons = null;
      // Both boxes are always created so ModeChanged can read them, but they are added to the
      // layout only in Extract, Border and CopyFaces modes.
      m_border_only_check = new CheckBox();
      m_make_copy_box = new CheckBox();
      if (CommandMode.Extract == mode || CommandMode.Border == mode || CommandMode.CopyFaces == mode)
      {
        m_border_only_check.Text = Localization.LocalizeString("Border only", 667);
        m_border_only_check.Checked = CommandMode.Border == mode;
        m_border_only_check.CheckedChanged += (sender, e) => 
        {
          ModeChanged();
        };
        m_make_copy_box.Text = Localization.LocalizeString("Extract a copy", 668);
        m_make_copy_box.Checked = CommandMode.CopyFaces == mode;
        m_make_copy_box.CheckedChanged += (sender, e) => 
        {
          ModeChanged();
        };
        // Border-only output has no copy variant, so the copy box starts disabled.
        if (CommandMode.Border == mode)
          m_make_copy_box.Enabled = false;
        option_buttons = new TableLayout
        {
          Spacing = spacing,
          Rows =
          {
            new TableRow(
              new TableCell(m_border_only_check,false),null
            ),
            new TableRow(
              new TableCell(m_make_copy_box,false),null
            )
          }
        };
      }

      var panel_layout = new StackLayout
      {
        Spacing = 2 * spacing.Height,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = {row_layout}
      };
      if (null != option_buttons)
        panel_layout.Items.Add(option_buttons);
      this.Content = panel_layout;
    }

    public void SelectFaceAspectRatio()
    {
      // Passing true lets the user type a number at the prompt instead of picking a face.
      if (DataContext is ExtractMeshFacesByAspectRatioViewModel vm)
        vm.GetFaceAspectRatio(true);
    }
    void ModeChanged()
    {
      if (DataContext is ExtractMeshFacesByAspectRatioViewModel vm)
      {
        // Example: with border checked the mode is Border and the copy box is cleared. With border
        // unchecked, a checked copy box gives CopyFaces and an unchecked one gives Extract.
        if (m_border_only_check.Checked.GetValueOrDefault())
        {
          vm.Mode = CommandMode.Border;
          m_make_copy_box.Enabled = false;
          m_make_copy_box.Checked = false;
        }
        else
        {
          m_make_copy_box.Enabled = true;
          vm.Mode = m_make_copy_box.Checked.GetValueOrDefault() ? CommandMode.CopyFaces : CommandMode.Extract;
        }
      }
    }
  }
}
