/*
 * Builds the panel for the draft-angle command dialog. It has two steppers bound to the view
 * model's start and end angles and, except in select mode, border-only and copy check boxes. The
 * steppers update the view model through data binding. ModeChanged folds the check box states into
 * a single mode. Nothing reaches the view model until DataContext is set to one.
 */
using System.Linq;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;
using Eto.Drawing;

namespace Commands.Commands
{
  class ExtractMeshFacesByDraftAngleDlg : Panel
  {
    readonly CheckBox m_border_only_check;
    readonly CheckBox m_make_copy_box;
    public ExtractMeshFacesByDraftAngleDlg(CommandMode mode)
    {
      var startNumericUpDown = new NumericStepper();
      // Each angle is limited to 0 through 180 degrees in steps of 1, shown with one decimal
      // place.
      startNumericUpDown.ValueBinding.BindDataContext<ExtractMeshFacesByDraftAngleViewModel>(m => m.StartDraftAngleInDegrees);
      startNumericUpDown.DecimalPlaces = 1;
      startNumericUpDown.MinValue = 0.0;
      startNumericUpDown.MaxValue = 180.0;
      startNumericUpDown.Increment = 1.0;

      var endNumericUpDown = new NumericStepper();
      endNumericUpDown.ValueBinding.BindDataContext<ExtractMeshFacesByDraftAngleViewModel>(m => m.EndDraftAngleInDegrees);
      endNumericUpDown.DecimalPlaces = 1;
      endNumericUpDown.MinValue = 0.0;
      endNumericUpDown.MaxValue = 180.0;
      endNumericUpDown.Increment = 1.0;

      var spacing = RhinoLayout.Spacing();
      TableLayout option_buttons = null;
      m_border_only_check = new CheckBox();
      // Always created so ModeChanged can read them, even when they are not placed in the layout.
      m_make_copy_box = new CheckBox();
      if (CommandMode.SelectFaces != mode) // Don't show optional extraction modes if in select mode.
      {        
        m_border_only_check.Text = Localization.LocalizeString("Border only", 355);
        m_border_only_check.Checked = CommandMode.Border == mode;
        m_border_only_check.CheckedChanged += (sender, e) => 
        {
          ModeChanged();
        };
        m_make_copy_box.Text = Localization.LocalizeString("Extract a copy", 567);
        m_make_copy_box.Checked = CommandMode.CopyFaces == mode;
        m_make_copy_box.CheckedChanged += (sender, e) => 
        {
          ModeChanged();
        };
        // Border output has no copy form, so the copy box starts disabled in Border mode.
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
      TableLayout numeric_type_in_buttons = new TableLayout
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow(
            new Label { Text = Localization.LocalizeString("Start angle from camera direction", 412), VerticalAlignment = VerticalAlignment.Center },
            new TableCell(startNumericUpDown,true)
          ),
          new TableRow(
            new Label { Text = Localization.LocalizeString("End angle from camera direction", 430), VerticalAlignment = VerticalAlignment.Center },
            endNumericUpDown
          )
        }
      };
      var panel_layout = new StackLayout
      {
        Spacing = 2 * spacing.Height,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = { numeric_type_in_buttons}
        
      };
      // The option check boxes are appended below the angle rows only when they were built.
      if (null != option_buttons)
        panel_layout.Items.Add(option_buttons);
      this.Content = panel_layout;
    }

    void ModeChanged()
    {
      if (DataContext is ExtractMeshFacesByDraftAngleViewModel vm)
      {
        // Border wins over copy: when it is checked, the copy box is cleared and disabled.
        // Otherwise the copy box chooses between CopyFaces and Extract.
        if (m_border_only_check.Checked.GetValueOrDefault())
        {
          vm.Mode = CommandMode.Border;
          m_make_copy_box.Enabled = false;
          // If clearing the box raises CheckedChanged again, the re-entry takes this same branch
          // and changes nothing.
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
