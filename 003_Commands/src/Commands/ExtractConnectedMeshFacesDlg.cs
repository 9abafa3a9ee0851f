/*
 * Builds the Eto panel for the connected-mesh-faces dialog, whose controls bind to an
 * ExtractConnectedMeshFacesViewModel set as DataContext. The angle editor and select-by drop-down
 * bind to the model's angle and comparison values, and an increment editor sets the angle's step.
 * Two pick buttons run model actions: one measures the angle between faces and the other edits the
 * selection on the command line. In every mode except SelectFaces, border and copy check boxes are
 * added, and ModeChanged turns their states into the model's Mode.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using System.Collections.Generic;

namespace Commands.Commands
{
  class ExtractConnectedMeshFacesDlg : Panel
  {
    readonly CheckBox m_border_check_box;
    readonly CheckBox m_make_copy_box;
    public ExtractConnectedMeshFacesDlg(double startingIncrement, CommandMode mode)
    {
      NumericUpDownByOrderOfMagnitude increment_edit = new NumericUpDownByOrderOfMagnitude();
      // Seeds the increment editor with the caller's value, which becomes the angle editor's
      // initial step below.
      increment_edit.SetBaseValue(startingIncrement);

      DropDown select_by = new DropDown();
      select_by.Items.Add(Localization.LocalizeString("Less than", 393));
      select_by.Items.Add(Localization.LocalizeString("Greater than", 394));
      // Index 0 is Less than and 1 is Greater than, matching how the command turns SelectFacesBy
      // into 0 or 1.
      select_by.SelectedIndexBinding.BindDataContext((ExtractConnectedMeshFacesViewModel m) => m.SelectFacesBy);

      NumericUpDownWithUnitParsing angle_edit = new NumericUpDownWithUnitParsing(true);
      angle_edit.BindDataContext(c => c.Value, (ExtractConnectedMeshFacesViewModel m) => m.AngleBetweenDegrees);
      angle_edit.DecimalPlaces = 2;
      angle_edit.MaximumDecimalPlaces = 5;
      angle_edit.MinValue = 0.0;
      // The angle is limited to 0 through 180 degrees, shown with two decimals and accepting up to
      // five.
      angle_edit.MaxValue = 180.0;
      angle_edit.Increment = increment_edit.Value;

      // Keeps the angle editor's step in sync whenever the increment changes.
      increment_edit.ValueChanged += (sender, args) =>
      {
        angle_edit.Increment = increment_edit.Value;
      };


      Label increment_label = new Label() { Text = Localization.LocalizeString("Increment", 354), VerticalAlignment = VerticalAlignment.Center };

      Button edit_selection = new Button() { Text = Localization.LocalizeString("Select faces to measure angle", 395) };
      edit_selection.Click += (sender, e) =>
      {
        // The handler runs through PushPickButton, so the model's face-angle measurement happens
        // as a pick action.
        this.PushPickButton((s, e2) => { AngleBetweenFaces(); });
      };


      m_border_check_box = new CheckBox();
      m_make_copy_box = new CheckBox();
      // Check boxes get text, initial state and handlers only outside SelectFaces mode; in that
      // mode they are created but never added to the layout.
      if (CommandMode.SelectFaces != mode)
      {
        m_border_check_box.Text = Localization.LocalizeString("Border only", 405);
        m_border_check_box.Checked = CommandMode.Border == mode;
        m_border_check_box.CheckedChanged += (sender, e) =>
        {
          ModeChanged();
        };

        m_make_copy_box.Text = Localization.LocalizeString("Extract a copy", 570);
        m_make_copy_box.Checked = CommandMode.CopyFaces == mode;
        m_make_copy_box.CheckedChanged += (sender, e) =>
        {
          ModeChanged();
        };

        // Starting in Border mode leaves copy disabled, the same state ModeChanged sets when
        // border is checked.
        if (CommandMode.Border == mode)
          m_make_copy_box.Enabled = false;
      }

      Button edit_selection2 = new Button() { Text = Localization.LocalizeString("Edit selection", 406) };
      edit_selection2.Click += (sender, e) =>
      {
        this.PushPickButton((s, e2) => { EditSelection(); });
      };

      Size SPACING = RhinoLayout.Spacing(RhinoLayout.SpacingType.Medium);

      TableLayout angle_table = new TableLayout
      {
        Spacing = SPACING,
        Rows =
        {
          new TableRow(select_by, angle_edit, new Label() { Text = Localization.LocalizeString("degrees", 409), VerticalAlignment = VerticalAlignment.Center }),
          new TableRow(increment_label, increment_edit, new TableCell())
        }
      };
      angle_edit.Width = 100;
      increment_edit.Width = 100;

      var msg = CommandMode.SelectFaces != mode ? Localization.LocalizeString("Extract faces connected with angle", 410) : Localization.LocalizeString("Select faces connected with angle", 572);
      var stacker = new StackLayout()
      {
        Spacing = 2 * SPACING.Height,
        HorizontalContentAlignment = HorizontalAlignment.Stretch
      };
      stacker.Items.Add(new StackLayout()
      {
        Spacing = SPACING.Height,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items =
        {
          new Label(){Text = msg},
          angle_table,
          new StackLayoutItem(edit_selection,HorizontalAlignment.Left, false)
        }
      });

      if (CommandMode.SelectFaces != mode)
      {
        stacker.Items.Add(new StackLayout { Spacing = SPACING.Height, Items = { m_border_check_box, m_make_copy_box } });
      }

      stacker.Items.Add(new StackLayoutItem(edit_selection2, HorizontalAlignment.Left, false));

      Content = stacker;
    }

    void EditSelection()
    {
      // Does nothing when the panel has no bound model.
      if(DataContext is ExtractConnectedMeshFacesViewModel model)
        model.CommandLine();
    }

    void AngleBetweenFaces()
    {
      (DataContext as ExtractConnectedMeshFacesViewModel)?.GetAngleBetweenFaceNormals();
    }

    /// <summary>
    /// Turns the two check boxes into a single mode. Border takes priority and clears copy;
    /// otherwise copy picks CopyFaces over Extract (which moves the faces out).
    /// </summary>
    void ModeChanged()
    {
      if (!(DataContext is ExtractConnectedMeshFacesViewModel model))
        return;

      if (m_border_check_box.Checked.GetValueOrDefault())
      {
        model.Mode = CommandMode.Border;
        m_make_copy_box.Enabled = false;
        // If clearing this box raises its CheckedChanged, the re-entered call still sees border
        // checked and keeps Border.
        m_make_copy_box.Checked = false;
      }
      else
      {
        m_make_copy_box.Enabled = true;
        // Example: border unchecked and copy checked gives CopyFaces; both unchecked gives
        // Extract.
        model.Mode = m_make_copy_box.Checked.GetValueOrDefault() ? CommandMode.CopyFaces : CommandMode.Extract;
      }
    }
  }
}
