/*
 * Builds the Box Edit side panel, whose numeric boxes, radio lists and check boxes are all bound
 * to one BoxEditViewModel taken from the document's runtime data, so every panel open on the same
 * document shares that model. Each of the size, scale, position and rotation sections has three
 * axis boxes, a uniform check box and an increment control. Each increment control pushes its
 * value into the view model and into its three axis boxes. PanelShown hooks the view model's
 * events and enables the interface. PanelHidden, PanelClosing and Dispose unhook only when no
 * other visible panel would still need them. Apply commits typed text, runs the transform with
 * events unhooked, then hooks them again.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using System.Runtime.InteropServices;
using Rhino.UI.Controls;

namespace Commands.Commands.BoxEdit
{
  /// <summary>
  /// typeof(BoxEditPanel).GUID returns this attribute's value, so PanelId and the lookup in
  /// GetVisiblePanelCount both rest on it.
  /// </summary>
  [Guid("14F035DC-C7E5-4EA5-BFAF-891CADF90BD0")]
  [RhinoPanelStyle(PanelStyles.Standard)]
  public class BoxEditPanel : Panel, IPanel, IHelp
  {
    /// <summary>
    /// Read through reflection from the Guid attribute, so it always matches the id used to find
    /// instances of this panel.
    /// </summary>
    public static Guid PanelId
    {
      get { return typeof(BoxEditPanel).GUID; }
    }

    /// <summary>
    /// The X, Y and Z labels are reused in all five sections, and the Min, Cen and Max strings fill
    /// all three pivot lists.
    /// </summary>
    private readonly string m_x_string = Localization.LocalizeString("X:", 845);
    private readonly string m_y_string = Localization.LocalizeString("Y:", 846);
    private readonly string m_z_string = Localization.LocalizeString("Z:", 847);
    private readonly string m_uniform_string = Localization.LocalizeString("Uniform", 848);
    private readonly string m_increment_string = Localization.LocalizeString("Increment:", 849);
    private readonly string m_min_string = Localization.LocalizeString("Min", 850);
    private readonly string m_cen_string = Localization.LocalizeString("Cen", 851);
    private readonly string m_max_string = Localization.LocalizeString("Max", 852);
    /// <summary>
    /// Shows the view model's SelectedObjectText through a one-way binding set up in the
    /// constructor.
    /// </summary>
    private readonly Label m_sel_obj_ct;
    private readonly Button m_apply_button;
    private readonly Button m_reset_button;
    private readonly Expander m_size_expander;
    /// <summary>
    /// Each axis box wraps its own sub view model, passed in at construction, so the box and that
    /// model stay in step without code in this class.
    /// </summary>
    internal BoxEditNumericUpDown SizeX;
    internal BoxEditNumericUpDown SizeY;
    internal BoxEditNumericUpDown SizeZ;
    private readonly Expander m_scale_expander;
    internal BoxEditNumericUpDown ScaleX;
    internal BoxEditNumericUpDown ScaleY;
    internal BoxEditNumericUpDown ScaleZ;
    private readonly Expander m_position_expander;
    internal BoxEditNumericUpDown MoveX;
    internal BoxEditNumericUpDown MoveY;
    internal BoxEditNumericUpDown MoveZ;
    private readonly Expander m_rotation_expander;
    internal BoxEditNumericUpDown RotX;
    internal BoxEditNumericUpDown RotY;
    internal BoxEditNumericUpDown RotZ;
    private readonly CheckBox m_rot_lock;
    private readonly Expander m_options_expander;
    /// <summary>
    /// Selected index 0, 1 or 2 maps to the X, Y or Z item and is bound two-way to
    /// UniformConstraint.
    /// </summary>
    private readonly RadioButtonList m_uniform_constraint;
    /// <summary>
    /// Index 0 is bounding boxes, 1 is gumball and 2 is block insert points, bound to PivotMode.
    /// </summary>
    private readonly RadioButtonList m_r_pivot_mode;
    private readonly TableLayout m_pivots;
    private readonly RadioButtonList m_r_pivot_x;
    private readonly RadioButtonList m_r_pivot_y;
    private readonly RadioButtonList m_r_pivot_z;
    /// <summary>
    /// Index 0 uses the world CPlane and index 1 the current CPlane, bound to CPlaneMode.
    /// </summary>
    private readonly RadioButtonList m_r_cplane;
    private readonly CheckBox m_chk_local;
    private readonly CheckBox m_chk_show;
    private readonly CheckBox m_chk_copy;
    private readonly CheckBox m_chk_selcopy;

    /// <summary>
    /// Holds the document's shared view model, or null when no document matches the serial number.
    /// In that case the constructor returns before building any controls.
    /// </summary>
    private BoxEditViewModel ViewModel { get; }

    /// <summary>
    /// Disposes the controls first, then unhooks with disposing set to true. That makes
    /// ShouldUnhook use a threshold of 1 visible panel instead of 2.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      base.Dispose(disposing);
      UnHookEvents(ViewModel.DocumentRuntimeSerialNumber, true);
    }

    public BoxEditPanel(UInt32 documentSerialNumber)
    {
      MinimumSize = new Size(200, 300);
      // Once the panel has loaded, this asks the view model to refresh the controls.
      LoadComplete += (sender, e) => ViewModel.UpdateControls();

      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      // GetValue keys the runtime data by the view model's type. It returns the model already
      // stored there, or builds one from the document serial number, so a second panel on the same
      // document receives the same instance.
      ViewModel = doc?.RuntimeData.GetValue<BoxEditViewModel>(typeof(BoxEditViewModel), r => new BoxEditViewModel(r.RuntimeSerialNumber));
      if (ViewModel == null)
        return;

      // On macOS, finishing the load also runs PanelShown with the Show reason. That hooks the
      // events and reads the selection at this point.
      if (Rhino.Runtime.HostUtils.RunningOnOSX)
        LoadComplete += (s, e) => PanelShown(ViewModel.DocumentRuntimeSerialNumber, ShowPanelReason.Show);

      // The document's distance display precision becomes the maximum number of decimal places for
      // all twelve axis boxes.
      var units_and_tol_dec_places = ViewModel.Document.ModelDistanceDisplayPrecision;
      // Setting the DataContext here is what lets every BindDataContext call below resolve against
      // this view model.
      DataContext = ViewModel;

      #region Base layout

      // The expanded state comes from a saved setting and defaults to true. PanelClosing writes it
      // back.
      m_size_expander = new Expander
      {
        Header = Localization.LocalizeString("Size:", 853),
        Expanded = ViewModel.GetSetting("SizeExpanded", true)
      };
      var e_size_inc = new NumericUpDownByOrderOfMagnitude
      {
        TabIndex = 5
      };
      // The control is seeded with the stored increment. Its resulting Value is then written back,
      // so the view model holds exactly what the control shows.
      e_size_inc.SetBaseValue(ViewModel.SizeIncrement);
      ViewModel.SizeIncrement = e_size_inc.Value;
      // From now on, each change in the increment control goes to the view model.
      e_size_inc.ValueChanged += (sender, args) => ViewModel.SizeIncrement = e_size_inc.Value;
      e_size_inc.Width = 70;

      // The box starts with the current increment. The handler below keeps it in step, and Y and Z
      // get the same pair of steps.
      SizeX = new BoxEditNumericUpDown(ViewModel.SizeXViewModel)
      {
        TabIndex = 1,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        Increment = e_size_inc.Value
      };
      // Three separate handlers per section, one per axis, make each increment change reach all
      // three boxes of that section.
      e_size_inc.ValueChanged += (sender, args) => SizeX.Increment = e_size_inc.Value;
      SizeY = new BoxEditNumericUpDown(ViewModel.SizeYViewModel)
      {
        TabIndex = 2,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        Increment = e_size_inc.Value
      };
      e_size_inc.ValueChanged += (sender, args) => SizeY.Increment = e_size_inc.Value;
      SizeZ = new BoxEditNumericUpDown(ViewModel.SizeZViewModel)
      {
        TabIndex = 3,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        Increment = e_size_inc.Value
      };
      e_size_inc.ValueChanged += (sender, args) => SizeZ.Increment = e_size_inc.Value;

      var size_lock = new CheckBox
      {
        Text = m_uniform_string,
        TabIndex = 4
      };
      // Two-way binding: ticking the box sets SizeLock, and a change to SizeLock in the model
      // updates the tick.
      size_lock.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.SizeLock);

      var spacing = RhinoLayout.Spacing();
      // The radio lists get a fixed horizontal gap of 10 and take their vertical gap from the
      // standard spacing width.
      var radiobutton_spacing = new Size(10, spacing.Width);
      var rootexpander_padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Left | RhinoLayout.PaddingType.Right);
      
      m_size_expander.Content = new RhinoPanelTableLayout
      {
        Rows =
        {
          new TableRow
          {
            // The X row holds the uniform box, the Y row the "Increment:" caption and the Z row
            // the increment control. The trailing null cell in the Z row lets the table give spare
            // width to an empty column.
            Cells =
            {
              new Label {Text = m_x_string, VerticalAlignment = VerticalAlignment.Center },
              SizeX,
              size_lock
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_y_string },
              SizeY,
              new StaticAlignedLabel{ Text = m_increment_string, VerticalAlignment = VerticalAlignment.Bottom }
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_z_string},
              SizeZ,
              e_size_inc,
              null
            }
          }
        }
      };

      // The scale section has the same layout as the size section, but its axis boxes set
      // UseDistanceDisplayMode to false.
      m_scale_expander = new Expander
      {
        Header = Localization.LocalizeString("Scale:", 854),
        Expanded = ViewModel.GetSetting("ScaleExpanded", true)
      };
      var e_scale_inc = new NumericUpDownByOrderOfMagnitude
      {
        TabIndex = 5,
      };
      // The stored scale increment is seeded and read back the same way as the size increment.
      e_scale_inc.SetBaseValue(ViewModel.ScaleIncrement);
      ViewModel.ScaleIncrement = e_scale_inc.Value;
      e_scale_inc.ValueChanged += (sender, args) => ViewModel.ScaleIncrement = e_scale_inc.Value;
      e_scale_inc.Width = 70;

      ScaleX = new BoxEditNumericUpDown(ViewModel.ScaleXViewModel)
      {
        TabIndex = 1,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        UseDistanceDisplayMode = false,
        Increment = e_scale_inc.Value
      };
      e_scale_inc.ValueChanged += (sender, args) => ScaleX.Increment = e_scale_inc.Value;
      ScaleY = new BoxEditNumericUpDown(ViewModel.ScaleYViewModel)
      {
        TabIndex = 2,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        UseDistanceDisplayMode = false,
        Increment = e_scale_inc.Value
      };
      e_scale_inc.ValueChanged += (sender, args) => ScaleY.Increment = e_scale_inc.Value;
      ScaleZ = new BoxEditNumericUpDown(ViewModel.ScaleZViewModel)
      {
        TabIndex = 3,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        UseDistanceDisplayMode = false,
        Increment = e_scale_inc.Value
      };
      e_scale_inc.ValueChanged += (sender, args) => ScaleZ.Increment = e_scale_inc.Value;

      var scale_uniform = new CheckBox
      {
        Text = m_uniform_string,
        TabIndex = 4
      };
      // Binds the scale section's uniform box to ScaleLock.
      scale_uniform.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.ScaleLock);

      m_scale_expander.Content = new TableLayout()
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_x_string },
              ScaleX,
              scale_uniform
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_y_string },
              ScaleY,
              new StaticAlignedLabel{ Text = m_increment_string, VerticalAlignment = VerticalAlignment.Bottom }
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_z_string},
              ScaleZ,
              e_scale_inc,
              null
            }
          }
        }
      };

      // The position section keeps distance display mode on, like the size section, and stores its
      // increment as PositionIncrement.
      m_position_expander = new Expander
      {
        Header = Localization.LocalizeString("Position:", 855),
        Expanded = ViewModel.GetSetting("PositionExpanded", true)
      };
      var e_move_inc = new NumericUpDownByOrderOfMagnitude
      {
        TabIndex = 5,
      };
      e_move_inc.SetBaseValue(ViewModel.PositionIncrement);
      ViewModel.PositionIncrement = e_move_inc.Value;
      e_move_inc.ValueChanged += (sender, args) => ViewModel.PositionIncrement = e_move_inc.Value;
      e_move_inc.Width = 70;

      MoveX = new BoxEditNumericUpDown(ViewModel.PositionXViewModel)
      {
        TabIndex = 1,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        Increment = e_move_inc.Value
      };
      e_move_inc.ValueChanged += (sender, args) => MoveX.Increment = e_move_inc.Value;
      MoveY = new BoxEditNumericUpDown(ViewModel.PositionYViewModel)
      {
        TabIndex = 2,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        Increment = e_move_inc.Value
      };
      e_move_inc.ValueChanged += (sender, args) => MoveY.Increment = e_move_inc.Value;
      MoveZ = new BoxEditNumericUpDown(ViewModel.PositionZViewModel)
      {
        TabIndex = 3,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        Increment = e_move_inc.Value
      };
      e_move_inc.ValueChanged += (sender, args) => MoveZ.Increment = e_move_inc.Value;
      
      var position_uniform = new CheckBox
      {
        Text = m_uniform_string,
        TabIndex = 4
      };
      // Binds the position section's uniform box to PositionLock.
      position_uniform.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.PositionLock);

      m_position_expander.Content = new TableLayout()
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_x_string },
              MoveX,
              position_uniform
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_y_string },
              MoveY,
              new StaticAlignedLabel{ Text = m_increment_string, VerticalAlignment = VerticalAlignment.Bottom }
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_z_string},
              MoveZ,
              e_move_inc,
              null
            }
          }
        }
      };

      // The rotation section turns distance display mode off, like the scale section.
      m_rotation_expander = new Expander
      {
        Header = Localization.LocalizeString("Rotation:", 856),
        Expanded = ViewModel.GetSetting("RotationExpanded", true)
      };
      var e_rot_inc = new NumericUpDownByOrderOfMagnitude
      {
        TabIndex = 5,
      };
      e_rot_inc.SetBaseValue(ViewModel.RotationIncrement);
      ViewModel.RotationIncrement = e_rot_inc.Value;
      e_rot_inc.ValueChanged += (sender, args) => ViewModel.RotationIncrement = e_rot_inc.Value;
      e_rot_inc.Width = 70;

      RotX = new BoxEditNumericUpDown(ViewModel.RotationXViewModel)
      {
        TabIndex = 1,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        UseDistanceDisplayMode = false,
        Increment = e_rot_inc.Value
      };
      e_rot_inc.ValueChanged += (sender, args) => RotX.Increment = e_rot_inc.Value;
      RotY = new BoxEditNumericUpDown(ViewModel.RotationYViewModel)
      {
        TabIndex = 2,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        UseDistanceDisplayMode = false,
        Increment = e_rot_inc.Value
      };
      e_rot_inc.ValueChanged += (sender, args) => RotY.Increment = e_rot_inc.Value;
      RotZ = new BoxEditNumericUpDown(ViewModel.RotationZViewModel)
      {
        TabIndex = 3,
        MaximumDecimalPlaces = units_and_tol_dec_places,
        UseDistanceDisplayMode = false,
        Increment = e_rot_inc.Value
      };
      e_rot_inc.ValueChanged += (sender, args) => RotZ.Increment = e_rot_inc.Value;

      // Unlike the other uniform boxes, this one is kept in a field. Its binding to RotationLock
      // works the same way.
      m_rot_lock = new CheckBox
      {
        Text = m_uniform_string,
        TabIndex = 4
      };
      m_rot_lock.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.RotationLock);

      m_rotation_expander.Content = new TableLayout()
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_x_string },
              RotX,
              m_rot_lock
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_y_string },
              RotY,
              new StaticAlignedLabel{ Text = m_increment_string, VerticalAlignment = VerticalAlignment.Bottom }
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_z_string},
              RotZ,
              e_rot_inc,
              null
            }
          }
        }
      };

      m_options_expander = new Expander
      {
        Header = Localization.LocalizeString("Options:", 857),
        Expanded = ViewModel.GetSetting("OptionsExpanded", true)
      };

      m_uniform_constraint = new RadioButtonList
      {
        Spacing = radiobutton_spacing,
        TabIndex = 1
      };
      m_uniform_constraint.Items.Add(Localization.LocalizeString("X", 257));
      m_uniform_constraint.Items.Add(Localization.LocalizeString("Y", 429));
      m_uniform_constraint.Items.Add(Localization.LocalizeString("Z", 1112));
      // Selecting X, Y or Z writes index 0, 1 or 2 to UniformConstraint.
      m_uniform_constraint.SelectedIndexBinding.BindDataContext((BoxEditViewModel m) => m.UniformConstraint);

      // One-way binding: the list is enabled only while EnableUniformConstraint is true.
      m_uniform_constraint.Bind(c => c.Enabled, ViewModel, m => m.EnableUniformConstraint);

      // Indents the constraint list by one spacing width from the left.
      var uniform_constraint = new StackLayout
      {
        Padding = new Padding(spacing.Width, 0, 0, 0),
        Items =
        {
          new StackLayoutItem(m_uniform_constraint)
        },
        TabIndex = 1
      };

      m_r_pivot_mode = new RadioButtonList
      {
        Spacing = radiobutton_spacing,
        Orientation = Orientation.Vertical,
        TabIndex = 1
      };
      m_r_pivot_mode.Items.Add(Localization.LocalizeString("Use bounding boxes", 1397));
      m_r_pivot_mode.Items.Add(Localization.LocalizeString("Use gumball", 1302));
      m_r_pivot_mode.Items.Add(Localization.LocalizeString("Block insert points", 1398));
      // Bound two-way to PivotMode.
      m_r_pivot_mode.SelectedIndexBinding.BindDataContext((BoxEditViewModel m) => m.PivotMode);
      // After each selection change this calls UpdateControls, as the local and show-box check
      // boxes also do.
      m_r_pivot_mode.SelectedIndexChanged += (sender, e) => ViewModel.UpdateControls();

      // In all three pivot lists, index 0 is Min, 1 is Cen and 2 is Max. Each list binds to
      // PivotX, PivotY or PivotZ.
      m_r_pivot_x = new RadioButtonList
      {
        Spacing = radiobutton_spacing,
        TabIndex = 1
      };
      m_r_pivot_x.Items.Add(m_min_string);
      m_r_pivot_x.Items.Add(m_cen_string);
      m_r_pivot_x.Items.Add(m_max_string);
      m_r_pivot_x.SelectedIndexBinding.BindDataContext((BoxEditViewModel m) => m.PivotX);

      m_r_pivot_y = new RadioButtonList
      {
        Spacing = radiobutton_spacing,
        TabIndex = 2
      };
      m_r_pivot_y.Items.Add(m_min_string);
      m_r_pivot_y.Items.Add(m_cen_string);
      m_r_pivot_y.Items.Add(m_max_string);
      m_r_pivot_y.SelectedIndexBinding.BindDataContext((BoxEditViewModel m) => m.PivotY);

      m_r_pivot_z = new RadioButtonList
      {
        Spacing = radiobutton_spacing,
        TabIndex = 3
      };
      m_r_pivot_z.Items.Add(m_min_string);
      m_r_pivot_z.Items.Add(m_cen_string);
      m_r_pivot_z.Items.Add(m_max_string);
      m_r_pivot_z.SelectedIndexBinding.BindDataContext((BoxEditViewModel m) => m.PivotZ);

      // Groups the three pivot lists so a single binding can enable or disable them together.
      m_pivots = new TableLayout()
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_x_string },
              m_r_pivot_x
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_y_string },
              m_r_pivot_y
            }
          },
          new TableRow
          {
            Cells =
            {
              new Label {Text = m_z_string },
              m_r_pivot_z
            }
          }
        }
      };
      // The whole pivot table follows EnablePivots.
      m_pivots.Bind(c => c.Enabled, ViewModel, m => m.EnablePivots);

      m_r_cplane = new RadioButtonList
      {
        TabIndex = 4,
        Spacing = spacing
      };
      m_r_cplane.Items.Add(Localization.LocalizeString("Use world CPlane", 858));
      m_r_cplane.Items.Add(Localization.LocalizeString("Use current CPlane", 859));
      // Bound two-way to CPlaneMode.
      m_r_cplane.SelectedIndexBinding.BindDataContext((BoxEditViewModel m) => m.CPlaneMode);
      m_r_cplane.Orientation = Orientation.Vertical;

      m_chk_local = new CheckBox
      {
        Text = Localization.LocalizeString("Transform objects individually", 860),
        TabIndex = 5
      };

      // Bound two-way to LocalMode.
      m_chk_local.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.LocalMode);
      // Toggling this box also calls UpdateControls on the view model.
      m_chk_local.CheckedChanged += (sender, e) => ViewModel.UpdateControls();
      // This box can be enabled or disabled by the view model through EnableLocal.
      m_chk_local.Bind(c => c.Enabled, ViewModel, m => m.EnableLocal);

      m_chk_show = new CheckBox
      {
        Text = Localization.LocalizeString("Show bounding box", 861),
        TabIndex = 6
      };
      // Bound two-way to ShowBbox, and it also calls UpdateControls when toggled.
      m_chk_show.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.ShowBbox);
      m_chk_show.CheckedChanged += (sender, e) => ViewModel.UpdateControls();

      #region Copy objects check boxes

      m_chk_copy = new CheckBox
      {
        Text = Localization.LocalizeString("Copy objects", 862),
        TabIndex = 7
      };
      // Bound two-way to CopyObjects. UpdateSelCopy keeps the dependent box's enabled state in
      // step.
      m_chk_copy.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.CopyObjects);
      m_chk_copy.CheckedChanged += (sender, e) => UpdateSelCopy();

      // Starts enabled only when the copy box is ticked. A null Checked value counts as unticked.
      m_chk_selcopy = new CheckBox
      {
        Text = Localization.LocalizeString("Select copied objects", 863),
        TabIndex = 8,
        Enabled = m_chk_copy.Checked.GetValueOrDefault()
      };

      m_chk_selcopy.CheckedBinding.BindDataContext((BoxEditViewModel m) => m.SelectCopiedObjects);

      // Indents the select-copied box by two spacing widths to show that it depends on the copy
      // box.
      var chk_ss = new TableLayout
      {
        Padding = new Padding(spacing.Width * 2, 0, 0, 0),
        Rows =
        {
          new TableRow { Cells = {m_chk_selcopy }}
        }
      };
      // The copy box sits above its indented dependent. A trailing null row takes any extra
      // height.
      var chk_con = new TableLayout
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow{Cells = { m_chk_copy }},
          new TableRow{Cells = { chk_ss }},
          null
        }
      };

      #endregion

      // Options rows from top to bottom: uniform constraint, a spacer, the pivot heading, the
      // indented pivot mode list, the pivot axes, two spacers, the CPlane choice, then the three
      // check box groups.
      m_options_expander.Content = new TableLayout()
      {
        Spacing = spacing,
        Rows =
        {
          new TableRow {Cells = 
          {
            new TableLayout
            {
              Rows = 
              {
                new TableRow
                {
                  Cells =
                  {
                    new Label
                    {
                      Text = Localization.LocalizeString("Uniform:", 971), VerticalAlignment = VerticalAlignment.Top
                    },
                    uniform_constraint
                  }
                }
              }
            }
          }},

          null,

          new TableRow {Cells =
          {
            new TableLayout
            {
              Spacing = spacing,
              Rows =
              {
                new TableRow
                {
                  Cells =
                  {
                    new Label
                    {
                      Text = Localization.LocalizeString("Pivot location:", 864),
                      VerticalAlignment = VerticalAlignment.Top
                    }
                  }
                }
              }
            }
          }},

          new TableRow {Cells =
          {
            new RhinoIndentedTableLayout(RhinoLayout.SpacingType.Big)
            {
              Spacing = spacing,
              Rows =
              {
                new TableRow
                {
                  Cells =
                  {
                    m_r_pivot_mode
                  }
                },
              }
            }
          }},

          m_pivots,
          null,
          null,
          m_r_cplane,
          m_chk_local,
          m_chk_show,
          chk_con
        }
      };

      #endregion

      // This initial text shows only until the binding on the next line replaces it with
      // SelectedObjectText.
      m_sel_obj_ct = new Label { Text = Localization.LocalizeString("0 objects selected", 640) };
      m_sel_obj_ct.Bind(c => c.Text, ViewModel, m => m.SelectedObjectText);

      var sel_obj_layout = new TableLayout
      {
        Padding = rootexpander_padding,
        Rows =
        {
          new TableRow {Cells = { m_sel_obj_ct, null }}
        }
      };

      m_apply_button = new Button { Text = Localization.LocalizeString("Apply", 865) };
      m_apply_button.Click += (sender, e) => Apply();

      m_reset_button = new Button { Text = Localization.LocalizeString("Reset", 866) };
      // Reset only calls the view model's UpdateControls, with no transform and no undo entry.
      m_reset_button.Click += (sender, e) => Reset();

      // On macOS, Reset is on the left and Apply is pushed right by a null cell. Elsewhere, Apply
      // and Reset sit on the left with the null cell last.
      var buttonsRow = Rhino.Runtime.HostUtils.RunningOnOSX 
          ? new TableRow(m_reset_button, null, m_apply_button)
          : new TableRow(m_apply_button, m_reset_button, null);

      var buttons = new TableLayout
      {
        Spacing = spacing,
        Padding = new Padding(rootexpander_padding.Left, 0, rootexpander_padding.Right, rootexpander_padding.Bottom),
        Rows = { buttonsRow }
      };
      buttons.Spacing = spacing;

      // The five sections scroll together. The final null row absorbs spare height, so collapsed
      // sections stay at the top.
      var scrollable = new Scrollable
      {
        Border = BorderType.None,
        Padding = 0,
        Content = new RhinoPanelTableLayout
        {
          Padding = new Padding(rootexpander_padding.Left, 0, rootexpander_padding.Right, 0),
          Rows =
          {
            new TableRow {Cells = { m_size_expander }},
            new TableRow {Cells = { m_scale_expander }},
            new TableRow {Cells = { m_position_expander }},
            new TableRow {Cells = { m_rotation_expander }},
            new TableRow {Cells = { m_options_expander }},
            null
          }
        }
      };

      var divider = new TableLayout
      {
        Padding = new Padding(rootexpander_padding.Left, 0, rootexpander_padding.Right, 0),
        Rows = { new Divider() }
      };

      // The whole interface starts disabled. It is enabled only through the binding below.
      Content = new TableLayout
      {
        Padding = 0,
        Spacing = spacing,
        Rows =
        {
          sel_obj_layout,
          new TableRow {Cells = { buttons }},
          divider,
          new TableRow { Cells = { scrollable }, ScaleHeight = true }
        },
        Enabled = false
      };

      // EnableUserInterface is set true in PanelShown when at least one object is selected, and
      // again at the end of Apply.
      Content.Bind(c => c.Enabled, ViewModel, m => m.EnableUserInterface);
    }

    /// <summary>
    /// Pressing G clicks the Apply button and marks the key as handled. The base handler still runs
    /// afterward.
    /// </summary>
    protected override void OnKeyDown(KeyEventArgs e)
    {
      if (e.Key == Keys.G)
      {
        m_apply_button.PerformClick();
        e.Handled = true;
      }

      base.OnKeyDown(e);
    }

    /// <summary>
    /// Counts the visible instances of this panel type that belong to this panel's document. A null
    /// list from GetPanels counts as 0.
    /// </summary>
    private int GetVisiblePanelCount()
    {
      var panels = Panels.GetPanels(GetType().GUID, ViewModel.Document);
      return panels?.Count(p => (p as BoxEditPanel).Visible) ?? 0;
    }

    /// <summary>
    /// Does nothing unless the reason is Show and the serial number matches this panel's document,
    /// so other documents' panels are left alone.
    /// </summary>
    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      if (reason != ShowPanelReason.Show || documentSerialNumber != ViewModel.DocumentRuntimeSerialNumber)
        return;

      // Events are hooked before the selection is read, so later selection changes also reach the
      // view model.
      ViewModel.HookEvents();

      ViewModel.FindSelectedObjects();

      // With zero selected objects the interface is left as it was; nothing here disables it.
      if (ViewModel.ObjectCount() > 0)
        ViewModel.EnableUserInterface = true;

      ViewModel.UpdatePanelControls(false);
      ViewModel.UpdateEnabledStates();
      // Drawing is allowed only after the controls and enabled states have been refreshed.
      ViewModel.AllowDraw = true;
    }

    /// <summary>
    /// Returns true only when it actually unhooked. PanelClosing uses that result to decide whether
    /// to save settings.
    /// </summary>
    private bool UnHookEvents(uint documentSerialNumber, bool disposing)
    {
      var cleanup = ShouldUnhook(documentSerialNumber, disposing);
      if (!cleanup) return false;

      // Drawing is switched off before the events are removed.
      ViewModel.AllowDraw = false;
      ViewModel.UnHookEvents();

      return true;
    }

    /// <summary>
    /// Returns false for another document. Otherwise it compares the visible count with 1 while
    /// disposing and with 2 otherwise. Example: hiding with one visible panel gives 1 &lt; 2, so it
    /// unhooks. With two visible panels it gives 2 &lt; 2, false, and the shared model stays
    /// hooked.
    /// </summary>
    private bool ShouldUnhook(uint documentSerialNumber, bool disposing)
    {
      if (documentSerialNumber != ViewModel.DocumentRuntimeSerialNumber)
        return false;

      var target_count = disposing ? 1 : 2;
      return GetVisiblePanelCount() < target_count;
    }

    /// <summary>
    /// The reason is ignored. Any hide event for this document goes through the same visible-count
    /// check.
    /// </summary>
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      UnHookEvents(documentSerialNumber, false);
    }

    /// <summary>
    /// Expander states are saved only when UnHookEvents reports cleanup, which means no other
    /// visible panel still needs the shared view model.
    /// </summary>
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      var cleanup = UnHookEvents(documentSerialNumber, false);
      if (!cleanup) return;

      // Save expanders status to document settings
      if (m_size_expander.Expanded != ViewModel.GetSetting("SizeExpanded", m_size_expander.Expanded))
        ViewModel.SaveSetting("SizeExpanded", m_size_expander.Expanded);

      // Passing the current state as the default means a missing setting equals the current state,
      // so nothing is written. Example: no stored value and Expanded true gives GetSetting true,
      // so no save.
      if (m_scale_expander.Expanded != ViewModel.GetSetting("ScaleExpanded", m_scale_expander.Expanded))
        ViewModel.SaveSetting("ScaleExpanded", m_scale_expander.Expanded);

      if (m_position_expander.Expanded != ViewModel.GetSetting("PositionExpanded", m_position_expander.Expanded))
        ViewModel.SaveSetting("PositionExpanded", m_position_expander.Expanded);

      if (m_rotation_expander.Expanded != ViewModel.GetSetting("RotationExpanded", m_rotation_expander.Expanded))
        ViewModel.SaveSetting("RotationExpanded", m_rotation_expander.Expanded);

      if (m_options_expander.Expanded != ViewModel.GetSetting("OptionsExpanded", m_options_expander.Expanded))
        ViewModel.SaveSetting("OptionsExpanded", m_options_expander.Expanded);
    }

    /// <summary>
    /// Enables the select-copied box only while the copy box is ticked, treating null as unticked.
    /// </summary>
    private void UpdateSelCopy()
    {
      m_chk_selcopy.Enabled = m_chk_copy.Checked.GetValueOrDefault();
    }

    /// <summary>
    /// Commits the change to the undo redo list
    /// </summary>
    public void Apply()
    {
      // Typed text that has not yet been committed in an axis box is committed first, so the
      // transform uses it.
      ViewModel.CommitPendingKeyedInText();

      // unhook from solution and view events
      ViewModel.UnHookEvents();

      // Since the document is not modified untill the TransformObjects is called
      // the ObjectTransform Command is not called after the document has been transformed
      // and any objects selected by the command would be lost. TransformObjects will call
      // EnableUserInterface to restore the selection and population of objects.
      ViewModel.ApplyingBoxEditCommand = true;

      // The copy choices are read straight from the check boxes at the moment Apply runs.
      var copy = m_chk_copy.Checked.GetValueOrDefault();
      var selcopy = m_chk_selcopy.Checked.GetValueOrDefault();

      // Transform the objects
      if (ViewModel.TransformObjects(copy, selcopy))
        ViewModel.UpdatePanelControls(true);

      // Transformation is complete
      ViewModel.ApplyingBoxEditCommand = false;

      // Events are hooked again whether or not TransformObjects succeeded.
      // UpdatePanelControls(true) runs only when it returns true.
      ViewModel.HookEvents();

      // The interface is enabled after every Apply, even when the transform reported failure.
      ViewModel.EnableUserInterface = true;
    }

    /// <summary>
    /// Called when the reset button is pressed
    /// </summary>
    public void Reset()
    {
      // Reset does the same thing as the refresh that runs when the panel finishes loading.
      ViewModel.UpdateControls();
    }

    /// <summary>
    /// Help Url
    /// </summary>
    public string HelpUrl => "commands/boxedit.htm";
  }
}
