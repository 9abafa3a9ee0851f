/*
 * Builds and runs the Eto dialog for an array-along-a-curve command, in which each control is
 * bound to one ArrayCurveAdvancedViewModel that also serves as the DataContext. The constructor
 * creates the view model and then calls CreateUi, which lays out six collapsible sections and
 * stores the span-length slider and the Match button for later use. Buttons that pick geometry in
 * the viewport go through PushPickButton and hand the actual work to view model methods
 * (PickObject, PickCurve, SelectOrientationGeometry, Match). After load, and whenever a section is
 * expanded or collapsed, SyncSizeToPreferred fits the dialog to its content. A handler on Rhino's
 * global Escape event closes the dialog unless the view model is computing. OnClosing removes that
 * handler and turns off the view model's preview.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.FileIO;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using System;
using System.Collections.Generic;
using System.Linq;
using Commands.Commands.ArrayCurveAdvanced;
using Label = Eto.Forms.Label;
using Math = System.Math;
using Slider = Rhino.UI.Controls.Slider;
using Resources = Rhino.Resources;

namespace Commands.Commands.ArrayCurveAdvanced
{
  /// <summary>
  /// Sealed command dialog whose state lives in ViewModel; the dialog holds only layout, bindings,
  /// the Escape subscription and the two controls it must reach after construction.
  /// </summary>
  sealed class ArrayCurveAdvancedCommandDialog : Rhino.UI.Forms.CommandDialog
  {
    /// <summary>
    /// Kept as a field so CreateUi can wire its Click handler and place it in ButtonOptions,
    /// outside the main content stack.
    /// </summary>
    readonly Button m_btn_match = new Button { Text = Localization.LocalizeString("Match...", 3392) };
    /// <summary>
    /// Set once in the constructor and also assigned to DataContext, so the BindDataContext
    /// bindings and the code that calls ViewModel directly work on the same instance.
    /// </summary>
    public ArrayCurveAdvancedViewModel ViewModel;
    /// <summary>
    /// Assigned in CreateUi so SyncSpanLengthSliderRange can reach the slider later; it is null
    /// before CreateUi runs, which is why the call below uses the null-conditional operator.
    /// </summary>
    Slider m_slider_span_length;

    /// <summary>
    /// The span length slider's range must match the active curve's length.
    /// </summary>
    public void SyncSpanLengthSliderRange()
    {
      // With no target curve there is no length to use, so the slider keeps its current range.
      if (ViewModel?.TargetCurve == null)
        return;
      // The slider always starts at 0 and ends at the curve's maximum length; for example, a curve
      // whose ActiveCurveLengthMax is 12.5 gives a 0 to 12.5 range for both start and end thumbs.
      m_slider_span_length?.ResetMinMax(0, ViewModel.ActiveCurveLengthMax);
    }

    /// <summary>
    /// Keeps the exact delegate instance that was subscribed, so OnClosing can unsubscribe it; null
    /// means not currently subscribed.
    /// </summary>
    EventHandler m_escape_handler;
    /// <summary>
    /// Set by the first Escape press that schedules a close, so further presses before the dialog
    /// goes away do not queue more Close calls.
    /// </summary>
    bool m_escape_closing;

    /// <summary>
    /// Order matters here: the view model must exist before CreateUi, because CreateUi writes its
    /// selected indices and subscribes to its PropertyChanged event, and Width must be set first
    /// because CreateUi reads it to size the label column.
    /// </summary>
    public ArrayCurveAdvancedCommandDialog(RhinoDoc doc)
    {
      DataContext = ViewModel = new ArrayCurveAdvancedViewModel(doc);
      Width = 450;
      Title = Localization.LocalizeString("Array Curve", 2654);
      Content = CreateUi();

      // Size syncing and the Escape subscription wait until the dialog has loaded, when the native
      // window exists.
      LoadComplete += (sender, args) =>
      {
        // Posted rather than called directly so it runs after the platform finishes its first
        // layout pass; SyncSizeToPreferred returns early if the measured height is still not
        // positive.
        Application.Instance.AsyncInvoke(SyncSizeToPreferred);

        // The null check means a second LoadComplete cannot add a second handler for the same
        // dialog.
        if (m_escape_handler is null)
        {
          m_escape_handler = OnGlobalEscape;
          RhinoApp.EscapeKeyPressed += m_escape_handler;
        }
      };
    }

    /// <summary>
    /// RhinoApp.EscapeKeyPressed fires application-wide, not only when this dialog has focus; while
    /// the view model reports IsComputing the press is ignored, so the dialog stays open during a
    /// computation.
    /// </summary>
    void OnGlobalEscape(object sender, EventArgs e)
    {
      if (ViewModel is { IsComputing: true })
        return;

      if (m_escape_closing)
        return;

      // The flag is set before the close is posted, so a repeat press that arrives before the
      // posted action runs is dropped by the check above.
      m_escape_closing = true;
      // Close is queued on the UI thread, and Loaded is checked again inside because the dialog
      // may already have been closed by other means before the queued action runs.
      Application.Instance.AsyncInvoke(() =>
      {
        if (Loaded)
          Close(Rhino.Commands.Result.Cancel);
      });
    }

    public TableLayout CreateOptionsList()
    {
      return new TableLayout();
    }

    /// <summary>
    /// Builds the whole content tree and returns its root. Side effects: it resets the mode and
    /// block indices on the view model, sets m_slider_span_length and ButtonOptions, and subscribes
    /// to ViewModel.PropertyChanged, so it must run after ViewModel is assigned.
    /// </summary>
    public TableLayout CreateUi()
    {
      // Applies the Rhino look to the dialog before any child control is created.
      EtoExtensions.UseRhinoStyle(this);

      var columnWidth = Width;
      // Label-column width taken from the dialog width, so CreateUi depends on Width being set
      // first. With Width 450 this gives 450 / 3.8 = 118.4, truncated to 118 on Windows, and 450 /
      // 4.4 = 102.3, giving 102 on macOS. The height of 0 leaves height unconstrained, and
      // Math.Max keeps the width from going negative.
      var preferredSize = new Size(Math.Max((int)(columnWidth / (HostUtils.RunningOnOSX ? 4.4 : 3.8)), 0), 0);

      // Lower bound shared by all nine size fields, so a size can never be entered as zero or
      // negative.
      const double minValue = 0.00001;

      // Each build starts in the first mode (the Object segment, item 0 of seg_btn) with the first
      // block in the list selected.
      ViewModel.ModeSelectedIndex = 0;
      ViewModel.BlockSelectedIndex = 0;

      var inner_spacing = new Size(6, 1);
      var default_padding = new Size(2, 2);
      // The macOS values are larger because that platform's controls and section spacing are laid
      // out differently; the same values are reused by every section so their columns line up.
      var section_spacing = HostUtils.RunningOnOSX ? new Size(8, 5) : new Size(8, 2);
      var section_padding = HostUtils.RunningOnOSX
        ? new Padding(14, 2, 0, 9)
        : new Padding(14, 0, 0, 1);
      var button_padding = new Padding(0, 0, 70, 0);
      var icon_size = new Size(16, 16);

      // Only the document-objects icon is requested at 18 by 18; every other icon uses icon_size.
      var icon_doc_objects = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_ObjectManagerObjectsSvg, new Size(18, 18));
      var icon_curve = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_ObjectManagerCurveSvg, icon_size);
      var icon_pick_object = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.SelectSvg, icon_size);
      var icon_curvature = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_CurvatureSvg, icon_size);
      var icon_look_up = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.LookAboutLookUpSvg, icon_size);
      var icon_origin = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_CPlaneOriginSvg, icon_size);
      var icon_flip_direction = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.AnalyzeFlipDirectionSvg, icon_size);
      var icon_stairlike = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_ArrayCurveStairlikeSvg, icon_size);
      var icon_align_line = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_OsnapBetweenSvg, icon_size);
      var icon_blocks = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.BlockSvg, icon_size);
      var icon_bottom = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.AlignAndDistributeAlignBottomSvg, icon_size);
      var icon_center = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.AlignAndDistributeAlignHorizontalCentersSvg, icon_size);
      var icon_top = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.AlignAndDistributeAlignTopSvg, icon_size);
      var icon_left = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.AlignAndDistributeAlignLeftSvg, icon_size);
      var icon_right = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.AlignAndDistributeAlignRightSvg, icon_size);
      var icon_align_min = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_AlignObjectsSvg, icon_size);
      var icon_in_place = Resources.Assets.Rhino.Eto.Icons.TryGet(Resources.ResourceIds.Svg_ArrayCrvInPlaceObjectsWorldLocationSvg, icon_size);

      var lbl_source = new Label { Text = Localization.LocalizeString("Source", 2656) };
      var lbl_array_objects = new Label { Text = Localization.LocalizeString("Array objects", 2657) };

      var seg_btn_doc_objects = new ButtonSegmentedItem { Text = Localization.LocalizeString("Object", 2658), Image = icon_doc_objects, Width = 136 };
      var seg_btn_blocks = new ButtonSegmentedItem { Text = Localization.LocalizeString("Block", 4031), Image = icon_blocks, Width = 136 };
      // Block mode is enabled only when the document has at least one block definition, so an
      // empty block list cannot be chosen.
      seg_btn_blocks.Enabled = RhinoDoc.ActiveDoc.InstanceDefinitions.Count > 0;
      // Single selection, so exactly one mode segment can be active at a time.
      var seg_btn = new SegmentedButton { SelectionMode = SegmentedSelectionMode.Single, Items = { seg_btn_doc_objects, seg_btn_blocks } };

      // The item order in seg_btn defines the index: 0 is Object and 1 is Block. Reordering the
      // Items changes what each ModeSelectedIndex value means.
      seg_btn.BindDataContext(c => c.SelectedIndex, (ArrayCurveAdvancedViewModel m) => m.ModeSelectedIndex);

      // deliberately in two rows, so their width isn't limited to half of the UI ;-)
      var dd_blocks = new DropDown();
      // Items come from the view model's BlockList, the selection goes to BlockSelectedIndex, and
      // the dropdown is visible only in block mode.
      dd_blocks.BindDataContext(c => c.DataStore, (ArrayCurveAdvancedViewModel m) => m.BlockList);
      dd_blocks.BindDataContext(c => c.SelectedIndex, (ArrayCurveAdvancedViewModel m) => m.BlockSelectedIndex);
      dd_blocks.BindDataContext(c => c.Visible, (ArrayCurveAdvancedViewModel m) => m.IsBlockMode);

      var btn_select_objects = new Button { Image = icon_pick_object, Text = Localization.LocalizeString("Select objects", 2660) };
      // Visible only in geometry mode; together with the dropdown's IsBlockMode binding, the two
      // rows of tbl_array_objects swap so one source control shows at a time.
      btn_select_objects.BindDataContext(c => c.Visible, (ArrayCurveAdvancedViewModel m) => m.IsGeometryMode);
      // The pick runs through PushPickButton, and the view model's PickObject does the selecting
      // and stores the result.
      btn_select_objects.Click += (_, _) => this.PushPickButton((_, _) => ViewModel.PickObject());

      var chk_use_object_size = new CheckBox { Text = Localization.LocalizeString("Use object size", 2661) };
      chk_use_object_size.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.UseObjectSize);

      // "Object selection" TableLayout
      var size_curve_view = new Panel { MinimumSize = preferredSize };
      // Wrapping the label in a panel with preferredSize as minimum width gives every section the
      // same first-column width.
      size_curve_view.Content = lbl_source;

      var tbl_source_select = new TableLayout
      {
        Spacing = default_padding,
        Padding = new Padding(0, 0, 0, 1),
        Rows =
        {
          new TableRow(new TableCell(seg_btn, false)),
        },
      };

      // On macOS, recompute the segment width whenever the layout width changes so the
      // segmented button fills the row
      if (HostUtils.RunningOnOSX)
      {
        // Only on macOS the two segments are resized to split the row evenly after subtracting 2 ×
        // 2 px of spacing; for example, a 280 px layout gives (280 − 4) / 2 = 138 px per segment.
        tbl_source_select.SizeChanged += (_, _) =>
        {
          var w = (tbl_source_select.Width - 2 * 2) / 2;
          // A width of zero or less means the layout has not been measured yet, and an unchanged
          // width is skipped to avoid setting the same size again.
          if (w <= 0 || w == seg_btn_doc_objects.Width)
            return;

          seg_btn_doc_objects.Width = w;
          seg_btn_blocks.Width = w;
        };
      }

      // Both controls share this cell stack; their bound Visible flags ensure only one is shown.
      var tbl_array_objects = new TableLayout
      {
        Rows =
        {
          new TableRow(dd_blocks),
          new TableRow(btn_select_objects),
        },
      };

      // Grid of label column and control column; the null first cell in the last row keeps the
      // checkbox aligned under the controls rather than under the labels.
      var layout_source = new TableLayout
      {
        Padding = section_padding,
        Spacing = section_spacing,
        Rows =
        {
          new TableRow(new TableCell(size_curve_view), new TableCell(tbl_source_select)),
          new TableRow(new TableCell(lbl_array_objects), new TableCell(tbl_array_objects)),
          new TableRow(new TableCell(null, false), new TableCell(chk_use_object_size)),
        },
      };

      var stack_selection = new TableLayout
      {
        Spacing = inner_spacing,
        Rows =
        {
          new TableRow(new TableCell(layout_source)),
        },
      };

      // "Curve selection" TableLayout
      var lbl_curve = new Label { Text = Localization.LocalizeString("Curve", 2663) };
      var lbl_span_range = new Label { Text = Localization.LocalizeString("Span range", 2665) };

      // Chooses whether the span range is edited as a percentage of the curve or as a length along
      // it.
      var pbtn_use_span_percent = new PercentToggleButton();
      pbtn_use_span_percent.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.UseSpanPercent);

      // Two-thumb slider for start and end percentages, fixed at 0 to 100 with whole-number
      // display; it starts hidden because the dialog opens in length mode.
      var slider_span_percent = new Slider(this, true) { MultipleValues = true, Decimals = 0 };
      slider_span_percent.BindDataContext(c => c.Value1, (ArrayCurveAdvancedViewModel m) => m.StartPercent);
      slider_span_percent.BindDataContext(c => c.Value2, (ArrayCurveAdvancedViewModel m) => m.EndPercent);
      slider_span_percent.Visible = false;
      slider_span_percent.ResetMinMax(0, 100);

      // Two-thumb slider for start and end lengths with two decimals; its range is not set here
      // but by SyncSpanLengthSliderRange once a curve is known.
      var slider_span_length = new Slider(this, false) { MultipleValues = true, Decimals = 2 };
      slider_span_length.BindDataContext(c => c.Value1, (ArrayCurveAdvancedViewModel m) => m.StartLength);
      slider_span_length.BindDataContext(c => c.Value2, (ArrayCurveAdvancedViewModel m) => m.EndLength);
      // Starts in length mode; visibility of the two sliders changes only in the CheckedChanged
      // handler below.
      slider_span_length.Visible = true;
      m_slider_span_length = slider_span_length;

      // After each toggle exactly one of the two sliders is visible, chosen from the view model's
      // UseSpanPercent.
      pbtn_use_span_percent.CheckedChanged += (_, _) =>
      {
        slider_span_percent.Visible = ViewModel.UseSpanPercent;
        slider_span_length.Visible = !slider_span_percent.Visible;
      };

      // Keeps the length slider's range in step with the curve whenever the view model reports a
      // new ActiveCurveLengthMax, including changes not started by the Select curve button.
      ViewModel.PropertyChanged += (_, args) =>
      {
        if (args.PropertyName == nameof(ViewModel.ActiveCurveLengthMax))
          SyncSpanLengthSliderRange();
      };

      var selectCurveButton = new Button
      {
        Text = Localization.LocalizeString("Select curve", 2664),
        Image = icon_curve,
        ImagePosition = ButtonImagePosition.Left,
      };
      // Old grips are cleared before a new curve is picked, and the slider range is synced right
      // after the pick so it matches the new curve's length.
      selectCurveButton.Click += (sender, args) => this.PushPickButton((_, _) =>
      {
        ViewModel.ClearGrips();
        ViewModel.PickCurve();
        SyncSpanLengthSliderRange();
      });

      var curve_label_panel = new Panel();
      // Same minimum width as the Source label so the Curve section's columns line up with the
      // other sections.
      curve_label_panel.MinimumSize = size_curve_view.MinimumSize;
      curve_label_panel.Content = lbl_curve;

      var chk_center_objects_on_curve_end = new CheckBox { Text = Localization.LocalizeString("On ends", 2666) };
      chk_center_objects_on_curve_end.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.CenterObjectsOnCurveEnds);

      var chk_snap_to_curve_kinks = new CheckBox { Text = Localization.LocalizeString("At kinks", 2667) };
      chk_snap_to_curve_kinks.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.SnapToKinks);

      var chk_repeat_segments = new CheckBox { Text = Localization.LocalizeString("Repeat segments", 2668) };
      // Repeat segments can be changed only while snapping to kinks is on.
      chk_repeat_segments.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.SnapToKinks);
      chk_repeat_segments.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.RepeatSegments);

      // Both sliders sit in one two-row table; because only one is visible at a time, they appear
      // to occupy the same spot.
      var tbl_span_length = new TableLayout { Spacing = new Size(0, 0) };
      tbl_span_length.Rows.Add(new TableRow(new TableCell(slider_span_percent, true)));
      tbl_span_length.Rows.Add(new TableRow(new TableCell(slider_span_length, true)));

      // Sets the toggle button's height for each platform.
      pbtn_use_span_percent.Height = HostUtils.RunningOnOSX ? 17 : 18;

      var span_range_controls = new TableLayout
      {
        Spacing = default_padding,
        Rows =
        {
          new TableRow(
            new TableCell(tbl_span_length, true),
            new TableCell(pbtn_use_span_percent)),
        },
      };

      // Rows of the Curve Selection section; null first cells keep the three checkboxes in the
      // control column.
      var layout_sizing = new TableLayout
      {
        Padding = section_padding,
        Spacing = section_spacing,
        Rows =
        {
          new TableRow(new TableCell(curve_label_panel), new TableCell(selectCurveButton)),
          new TableRow(new TableCell(lbl_span_range), new TableCell(span_range_controls, true)),
          new TableRow(new TableCell(null, false), new TableCell(chk_center_objects_on_curve_end)),
          new TableRow(new TableCell(null, false), new TableCell(chk_snap_to_curve_kinks)),
          new TableRow(new TableCell(null, false), new TableCell(chk_repeat_segments)),
        },
      };

      var stack_sizing = new TableLayout { Spacing = inner_spacing };
      stack_sizing.Rows.Add(new TableRow(new TableCell(layout_sizing)));

      // "Scale" TableLayout
      var btn_scale_mode_lock = new ScaleButton { Width = 28 };
      // The button's IsScale1D is bound to Scale1D, and the Click handler below also writes the
      // button's state back to the view model explicitly.
      btn_scale_mode_lock.BindDataContext(c => c.IsScale1D, (ArrayCurveAdvancedViewModel m) => m.Scale1D);
      btn_scale_mode_lock.Click += (_, _) =>
      {
        ViewModel.Scale1D = btn_scale_mode_lock.IsScale1D;
      };

      // "Start-Middle-End" vertical TableLayout, bound to View Model
      var y_mid_lock = new LockButton() { ToolTip = Localization.LocalizeString("Lock mid size", 2304) };
      y_mid_lock.BindDataContext(c => c.Unlocked, (ArrayCurveAdvancedViewModel m) => m.YUseMidSize);

      var y_end_lock = new LockButton() { ToolTip = Localization.LocalizeString("Lock end size", 2310) };
      y_end_lock.BindDataContext(c => c.Unlocked, (ArrayCurveAdvancedViewModel m) => m.YUseEndSize);

      // Every size field uses minValue as its floor, three decimals, and accepts Return to commit
      // the value.
      var y_start_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      y_start_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YStartSize);
      // The start fields are enabled by the per-axis Use…StartSize flags, while the mid and end
      // fields use separate view model properties.
      y_start_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YUseStartSize);

      var y_mid_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      y_mid_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YMidSize);
      y_mid_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YMidEnabled);

      var y_end_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      y_end_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.YEndSize);
      y_end_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.YEndEnabled);

      var x_mid_lock = new LockButton() { ToolTip = Localization.LocalizeString("Lock mid size", 2311) };
      x_mid_lock.BindDataContext(c => c.Unlocked, (ArrayCurveAdvancedViewModel m) => m.XUseMidSize);
      // The X lock buttons are shown only in one-dimensional scale mode and are enabled only while
      // the X start size is in use.
      x_mid_lock.BindDataContext(c => c.Visible, (ArrayCurveAdvancedViewModel m) => m.IsScale1D);
      x_mid_lock.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XUseStartSize);

      var x_end_lock = new LockButton() { ToolTip = Localization.LocalizeString("Lock end size", 2312) };
      x_end_lock.BindDataContext(c => c.Unlocked, (ArrayCurveAdvancedViewModel m) => m.XUseEndSize);
      x_end_lock.BindDataContext(c => c.Visible, (ArrayCurveAdvancedViewModel m) => m.IsScale1D);
      x_end_lock.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XUseStartSize);

      var x_start_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      x_start_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XStartSize);
      x_start_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XUseStartSize);

      var x_mid_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      x_mid_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XMidSize);
      // X mid and end fields are enabled by their own view model flags, which are separate from
      // the lock buttons' Unlocked state.
      x_mid_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XEnableMidSizeControls);

      var x_end_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      x_end_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.XEndSize);
      x_end_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.XEnableEndSizeControls);


      var z_mid_lock = new LockButton() { ToolTip = Localization.LocalizeString("Lock mid size", 3709) };
      z_mid_lock.BindDataContext(c => c.Unlocked, (ArrayCurveAdvancedViewModel m) => m.ZUseMidSize);
      // The Z locks follow the same rules as X: shown only in one-dimensional scale mode and
      // enabled only while the Z start size is used.
      z_mid_lock.BindDataContext(c => c.Visible, (ArrayCurveAdvancedViewModel m) => m.IsScale1D);
      z_mid_lock.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZUseStartSize);

      var z_end_lock = new LockButton() { ToolTip = Localization.LocalizeString("Lock end size", 3710) };
      z_end_lock.BindDataContext(c => c.Unlocked, (ArrayCurveAdvancedViewModel m) => m.ZUseEndSize);
      z_end_lock.BindDataContext(c => c.Visible, (ArrayCurveAdvancedViewModel m) => m.IsScale1D);
      z_end_lock.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZUseStartSize);

      var z_start_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      z_start_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZStartSize);
      z_start_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZUseStartSize);

      var z_mid_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      z_mid_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZMidSize);
      z_mid_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZEnableMidSizeControls);

      var z_end_controller = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = minValue,
        DecimalPlaces = 3,
        WantReturn = true,
      };
      z_end_controller.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ZEndSize);
      z_end_controller.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.ZEnableEndSizeControls);

      // Seven-column grid: spacer panel, axis label, Start, lock slot, Mid, lock slot, End. Only
      // the Y row fills the lock slots; the X and Z rows put null cells there so the columns stay
      // aligned.
      var tbl_scale_controls = new TableLayout();
      tbl_scale_controls.Spacing = new Size(2, 1);
      tbl_scale_controls.Padding = new Padding(0, 0, 0, 0);

      // Extra vertical gap on macOS so the scale rows match section spacing: 5 − 2 × 1 = 3 px
      // there, and 0 on Windows, where no filler rows are added.
      int startMidEndRowDif_y = HostUtils.RunningOnOSX ? section_spacing.Height - (2 * tbl_scale_controls.Spacing.Height) : 0;
      var scaleTableRowPadding_y = new Size(0, 0);
      var lbl_start = new Label { Text = Localization.LocalizeString("Start", 2669), TextAlignment = TextAlignment.Center };
      // Header row; the empty label fills the axis-label column so Start, Mid and End sit above
      // their fields.
      tbl_scale_controls.Rows.Add(new TableRow(
        new[] {new TableCell(new Panel { MinimumSize = scaleTableRowPadding_y }, false), new TableCell(new Label { Text = "" }, false), new TableCell(lbl_start, true), new TableCell(null, false), new TableCell(new Label { Text = Localization.LocalizeString("Mid", 2670), TextAlignment = TextAlignment.Center }, true), new TableCell(null, false), new TableCell(new Label { Text = Localization.LocalizeString("End", 2671), TextAlignment = TextAlignment.Center }, true)}));
      tbl_scale_controls.Rows.Add(new TableRow(
        new[] { new TableCell(new Panel { MinimumSize = scaleTableRowPadding_y }, false), new TableCell(new Label { Text = "X:", TextAlignment = TextAlignment.Right }, false), new TableCell(x_start_controller, true), new TableCell(null, false), new TableCell(x_mid_controller, true), new TableCell(null, false), new TableCell(x_end_controller, true) }));
      // Filler rows hold a single panel of the computed height and are added only when that height
      // is positive.
      if (startMidEndRowDif_y > 0)
        tbl_scale_controls.Rows.Add(new TableRow(new [] { new TableCell(new Panel { Height = startMidEndRowDif_y }, false) }));
      tbl_scale_controls.Rows.Add(new TableRow(
        new[] { new TableCell(new Panel { MinimumSize = scaleTableRowPadding_y }, false), new TableCell(new Label { Text = "Y:", TextAlignment = TextAlignment.Right }, false), new TableCell(y_start_controller, true), new TableCell(y_mid_lock, false), new TableCell(y_mid_controller, true), new TableCell(y_end_lock, false), new TableCell(y_end_controller, true)}));
      if (startMidEndRowDif_y > 0)
        tbl_scale_controls.Rows.Add(new TableRow(new [] { new TableCell(new Panel { Height = startMidEndRowDif_y }, false) }));
      tbl_scale_controls.Rows.Add(new TableRow(
        new[] { new TableCell(new Panel { MinimumSize = scaleTableRowPadding_y }, false), new TableCell(new Label { Text = "Z:", TextAlignment = TextAlignment.Right }, false), new TableCell(z_start_controller, true), new TableCell(null, false), new TableCell(z_mid_controller, true), new TableCell(null, false), new TableCell(z_end_controller, true) }));

      // Measures the header label so the scale lock button can line up with the X row: top padding
      // is the label height plus one row of spacing, so a 16 px label gives 17 px.
      var preferred_scale_label_height_px = (int)Math.Ceiling(lbl_start.GetPreferredSize().Height);
      var scale_layout_alignment_y_px = preferred_scale_label_height_px + tbl_scale_controls.Spacing.Height;
      var scale_layout_padding = HostUtils.RunningOnOSX
        ? new Padding(12, scale_layout_alignment_y_px, 6, 0)
        : new Padding(12, scale_layout_alignment_y_px, 6, 1);
      // The Scale lock button sits left of the controls, its top padding skipping the header row
      var scale_mode_layout = new TableLayout
      {
        Spacing = new Size(2, 1),
        Padding = scale_layout_padding,
        Rows =
        {
          new TableRow(new TableCell(btn_scale_mode_lock, false)),
        },
      };

      // Places the scale lock button to the left of the grid; only the grid stretches.
      var scale_layout = new TableLayout
      {
        Spacing = new Size(2, 1),
        Rows =
        {
          new TableRow(new TableCell(scale_mode_layout, false), new TableCell(tbl_scale_controls, true)),
        },
      };

      var size_control_layout = new TableLayout
      {
        Spacing = new Size(0, 1),
      };
      // On macOS the Sizes section gets the same bottom padding as the other sections (9 px),
      // since it does not use section_padding itself.
      if (HostUtils.RunningOnOSX)
        size_control_layout.Padding = new Padding(0, 0, 0, section_padding.Bottom);
      size_control_layout.Rows.Add(new TableRow(new TableCell(scale_layout, true)));

      // "Object count and spacing" layout
      var lbl_count = new Label { Text = Localization.LocalizeString("Object count", 2844) };
      var countPanel = new Panel { MinimumSize = preferredSize };
      // AutoCount reads DisplayedObjectCount each time it is called rather than taking a snapshot.
      // The range is 0 to 100000 in whole numbers, and ValueUpdateMode.Always updates the value
      // continuously. AlternateText starts from ObjectCountLabel and the binding below keeps it
      // current.
      var num_object_count = new ObjectCountStepper
      {
        AutoCount = () => ViewModel.DisplayedObjectCount,
        AlternateText = ViewModel.ObjectCountLabel,
        IsAlternateTextVisible = true,
        HideAlternateTextWhenValueChanges = true,
        DecimalPlaces = 0,
        MinValue = 0,
        MaxValue = 100000,
        WantReturn = true,
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Always,
      };
      num_object_count.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.ObjectCount);
      num_object_count.BindDataContext(c => c.AlternateText, (ArrayCurveAdvancedViewModel m) => m.ObjectCountLabel);

      // The whole field is disabled when the view model reports that the count cannot be set.
      num_object_count.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.CountControlEnabled);

      // The alternate text is shown exactly when the value is 0; this is checked on every change
      // and again on first show so the initial state is correct.
      num_object_count.ValueChanged +=
        (_, _) => num_object_count.IsAlternateTextVisible = num_object_count.Value == 0;
      num_object_count.Shown +=
        (_, _) => num_object_count.IsAlternateTextVisible = num_object_count.Value == 0;


      countPanel.Content = lbl_count;
      // end Object Count block

      var lbl_spacing = new Label { Text = Localization.LocalizeString("Spacing distance", 2673) };
      var spacingPanel = new Panel { MinimumSize = preferredSize };
      spacingPanel.Content = lbl_spacing;

      // The wide initial limits are replaced by the bindings below, which take min, max, increment
      // and decimal places from the view model, so the field's limits change with the spacing
      // mode.
      var num_spacing = new NumericUpDownWithUnitParsing(true)
      {
        MinValue = double.MinValue,
        MaxValue = double.MaxValue,
        DecimalPlaces = 3,
        Increment = 1,
        WantReturn = true,
      };
      num_spacing.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.SpacingDisplay);
      num_spacing.BindDataContext(c => c.MinValue, (ArrayCurveAdvancedViewModel m) => m.SpacingMinValue);
      num_spacing.BindDataContext(c => c.MaxValue, (ArrayCurveAdvancedViewModel m) => m.SpacingMaxValue);
      num_spacing.BindDataContext(c => c.Increment, (ArrayCurveAdvancedViewModel m) => m.SpacingIncrement);
      num_spacing.BindDataContext(c => c.DecimalPlaces, (ArrayCurveAdvancedViewModel m) => m.SpacingDecimalPlaces);
      num_spacing.BindDataContext(c => c.Enabled, (ArrayCurveAdvancedViewModel m) => m.SpacingControlEnabled);

      var chk_relax_spacing = new CheckBox { Text = Localization.LocalizeString("Relax spacing", 2674) };
      chk_relax_spacing.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.RelaxSpacing);

      var pbtn_spacing_mode = new PercentToggleButton();
      // Switches the spacing field between its two modes through SpacingMode, which the view model
      // uses for the limits bound above.
      pbtn_spacing_mode.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.SpacingMode);

      var chk_box_rot_spacing = new CheckBox { Text = Localization.LocalizeString("Box rotation spacing", 2676) };
      // Bound to the same UseRotationSpacing property as chk_rot_spacing further down, so both
      // checkboxes always show the same value.
      chk_box_rot_spacing.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.UseRotationSpacing);

      // fit min width of eto controls
      var control_width = 150;
      num_object_count.Width = control_width;
      num_spacing.Width = control_width;

      var tbl_spacing_controls = new TableLayout { Spacing = default_padding };
      tbl_spacing_controls.Rows.Add(new TableRow(new TableCell(num_spacing, false), new TableCell(pbtn_spacing_mode, false)));

      // The scaled null cell in the third column takes up extra width, so the count and spacing
      // controls keep their fixed width instead of stretching.
      var layout_spacing = new TableLayout
      {
        Spacing = section_spacing,
        Padding = section_padding,
        Rows =
        {
          new TableRow(new TableCell(countPanel, false), new TableCell(num_object_count, false), new TableCell(null, true)),
          new TableRow(new TableCell(spacingPanel, false), new TableCell(tbl_spacing_controls, false), new TableCell(null, true)),
          new TableRow(new TableCell(null, false), new TableCell(chk_relax_spacing, false), new TableCell(null, false)),
          new TableRow(new TableCell(null, false), new TableCell(chk_box_rot_spacing, false), new TableCell(null, false)),
        },
      };

      var stack_spacing = new TableLayout { Spacing = inner_spacing };
      stack_spacing.Rows.Add(new TableRow(new TableCell(layout_spacing)));

      // "Orientation" layout ================================================
      var lbl_orient_direction = new Label { Text = Localization.LocalizeString("Orient direction", 2678) };
      // Uses the same minimum width as the other label columns.
      var lbl_orient_direction_panel = new Panel { MinimumSize = size_curve_view.MinimumSize };
      lbl_orient_direction_panel.Content = lbl_orient_direction;

      var btn_pick_direction = new Button
      {
        Image = icon_pick_object,
        ImagePosition = ButtonImagePosition.Overlay,
        ToolTip = Localization.LocalizeString("Select orientation object", 2679),
      };
      // Picks an orientation object in the viewport; ViewModel.SelectOrientationGeometry handles
      // the selection.
      btn_pick_direction.Click += (_, _) => this.PushPickButton((_, _) => ViewModel.SelectOrientationGeometry());

      // English source strings passed to Localization.LocalizeString with their string IDs.
      const string item_type_curvature = "Curvature";
      const string item_type_world = "World Z";
      const string item_type_object = "Object";
      const string item_type_origin = "Origin";
      const string item_type_stairlike = "Stairlike";
      const string item_type_align_line = "Between";

      var lixt_item_type_curvature = new ImageListItem
      {
        Image = icon_curvature,
        Text = Localization.LocalizeString(item_type_curvature, 2680),
      };

      var lixt_item_type_world = new ImageListItem
      {
        Image = icon_look_up,
        Text = Localization.LocalizeString(item_type_world, 2681),
      };

      var lixt_item_type_object = new ImageListItem
      {
        Image = icon_pick_object,
        Text = Localization.LocalizeString(item_type_object, 2682),
      };

      var lixt_item_type_origin = new ImageListItem
      {
        Image = icon_origin,
        Text = Localization.LocalizeString(item_type_origin, 2683),
      };

      var lixt_item_type_stairlike = new ImageListItem
      {
        Image = icon_stairlike,
        Text = Localization.LocalizeString(item_type_stairlike, 2039),
      };

      var lixt_item_type_align_line = new ImageListItem
      {
        Image = icon_align_line,
        Text = Localization.LocalizeString(item_type_align_line, 4068),
      };

      // List order defines OrientationSelectedIndex: 0 Curvature, 1 World Z, 2 Object, 3 Origin, 4
      // Stairlike, 5 Between. Inserting or reordering items changes what a stored index means.
      var lii_item_types = new List<ImageListItem>(6) { lixt_item_type_curvature, lixt_item_type_world, lixt_item_type_object, lixt_item_type_origin, lixt_item_type_stairlike, lixt_item_type_align_line };

      var dd_direction_method = new DropDown();
      dd_direction_method.Items.AddRange(lii_item_types);
      dd_direction_method.BindDataContext(c => c.SelectedIndex, (ArrayCurveAdvancedViewModel m) => m.OrientationSelectedIndex);

      var btn_flip_direction = new Button
      {
        Image = icon_flip_direction,
        ImagePosition = ButtonImagePosition.Overlay,
        ToolTip = Localization.LocalizeString("Flip orientation direction", 2684)
      };
      // Toggles FlipOrientation on each click; the button has no binding, so it shows no on or off
      // state.
      btn_flip_direction.Click += (sender, args) => ViewModel.FlipOrientation = !ViewModel.FlipOrientation;

      var tbl_direction_dd = new TableLayout
      {
        Spacing = default_padding,
        Rows =
        {
          new TableRow(new TableCell(dd_direction_method, true), new TableCell(btn_pick_direction, false), new TableCell(btn_flip_direction, false)),
        },
      };

      var lbl_vertical_align = new Label { Text = Localization.LocalizeString("Vertical align", 2685) };

      const string vertical_align_bottom = "Bottom";
      const string vertical_align_center = "Center";
      const string vertical_align_top = "Top";
      const string vertical_align_in_place = "In place";
      var lixt_align_bottom = new ImageListItem
      {
        Image = icon_bottom,
        Text = Localization.LocalizeString(vertical_align_bottom, 2687),
      };

      var lixt_align_center = new ImageListItem
      {
        Image = icon_center,
        Text = Localization.LocalizeString(vertical_align_center, 2688),
      };

      var lixt_align_top = new ImageListItem
      {
        Image = icon_top,
        Text = Localization.LocalizeString(vertical_align_top, 2689),
      };

      var lixt_align_in_place = new ImageListItem
      {
        Image = icon_in_place,
        Text = Localization.LocalizeString(vertical_align_in_place, 3862),
      };
      // List order defines VerticalAlignmentSelectedIndex: 0 Bottom, 1 Center, 2 Top, 3 In place.
      var vertical_items = new List<ImageListItem>(4) { lixt_align_bottom, lixt_align_center, lixt_align_top, lixt_align_in_place };
      var dd_vertical_align = new DropDown();
      dd_vertical_align.Items.AddRange(vertical_items);
      dd_vertical_align.BindDataContext(c => c.SelectedIndex, (ArrayCurveAdvancedViewModel m) => m.VerticalAlignmentSelectedIndex);

      var lbl_horizontal_align = new Label { Text = Localization.LocalizeString("Horizontal align", 2690) };

      const string horizontal_align_left = "Left";
      const string horizontal_align_center = "Center";
      const string horizontal_align_right = "Right";
      const string horizontal_align_in_place = "In place";

      var lixt_horizontal_align_left = new ImageListItem
      {
        Image = icon_right,
        Text = Localization.LocalizeString(horizontal_align_left, 2691),
      };

      var lixt_horizontal_align_center = new ImageListItem
      {
        Image = icon_align_min,
        Text = Localization.LocalizeString(horizontal_align_center, 2692),
      };

      var lixt_horizontal_align_right = new ImageListItem
      {
        Image = icon_left,
        Text = Localization.LocalizeString(horizontal_align_right, 2693),
      };

      var lixt_horizontal_align_in_place = new ImageListItem
      {
        Image = icon_in_place,
        Text = Localization.LocalizeString(horizontal_align_in_place, 3863),
      };
      // List order defines HorizontalAlignmentSelectedIndex: 0 Left, 1 Center, 2 Right, 3 In
      // place.
      var horizontal_items = new List<ImageListItem>(4) { lixt_horizontal_align_left, lixt_horizontal_align_center, lixt_horizontal_align_right, lixt_horizontal_align_in_place };
      var dd_horizontal_align = new DropDown();
      dd_horizontal_align.Items.AddRange(horizontal_items);
      dd_horizontal_align.BindDataContext(c => c.SelectedIndex, (ArrayCurveAdvancedViewModel m) => m.HorizontalAlignmentSelectedIndex);

      var layout_orientation = new TableLayout
      {
        Spacing = section_spacing,
        Padding = section_padding,
        Rows =
        {
          new TableRow(new TableCell(lbl_orient_direction_panel, false), new TableCell(tbl_direction_dd, false)),
          new TableRow(new TableCell(lbl_vertical_align, false), new TableCell(dd_vertical_align, true)),
          new TableRow(new TableCell(lbl_horizontal_align, false), new TableCell(dd_horizontal_align, true)),
        },
      };
      // On Windows a trailing row with ScaleHeight takes the leftover vertical space, so the three
      // orientation rows stay at the top.
      if (!HostUtils.RunningOnOSX)
        layout_orientation.Rows.Add(new TableRow(new TableCell(null, false)) { ScaleHeight = true });

      var stack_orientation = new TableLayout { Spacing = inner_spacing };
      stack_orientation.Rows.Add(new TableRow(new TableCell(layout_orientation, false)));

      //END "Orientation" layout ================================================

      //BEGIN "Offsets" layout ================================================

      var lbl_offset_panel = new Panel { MinimumSize = preferredSize };
      lbl_offset_panel.Content = new Label { Text = Localization.LocalizeString("Offsets", 2695) };

      var lbl_u_offset = new Label { Text = Localization.LocalizeString("U:", 2696) };
      // Offset fields set no minimum or maximum, so any value is accepted; the toggle below
      // decides whether the values are percentages.
      var num_u_offset = new NumericUpDownWithUnitParsing(true)
      {
        DecimalPlaces = 3,
        WantReturn = true,
      };
      num_u_offset.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.OffsetU);

      var lbl_v_offset = new Label { Text = Localization.LocalizeString("V:", 2697) };
      var num_v_offset = new NumericUpDownWithUnitParsing(true)
      {
        DecimalPlaces = 3,
        WantReturn = true,
      };
      num_v_offset.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.OffsetV);

      var lbl_n_offset = new Label { Text = Localization.LocalizeString("N:", 2698) };
      var num_n_offset = new NumericUpDownWithUnitParsing(true)
      {
        DecimalPlaces = 3,
        WantReturn = true,
      };
      num_n_offset.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.OffsetN);

      var pbtn_percent_setting = new PercentToggleButton();
      pbtn_percent_setting.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.OffsetsAsPercent);

      var lbl_rotation_settings = new Label { Text = Localization.LocalizeString("Rotation", 2699) };

      // Rotation, pitch and roll all use a 0 to 360 range with DynamicDecimals; on macOS a height
      // of -1 leaves the slider at Eto's automatic size.
      var slider_rotation = new Slider(this, false) { Decimals = 0, DynamicDecimals = true };
      if (HostUtils.RunningOnOSX)
        slider_rotation.Height = -1;
      slider_rotation.SetMinMax(0.0, 360.0);
      slider_rotation.BindDataContext(c => c.Value1, (ArrayCurveAdvancedViewModel m) => m.RotationDegrees);

      var chk_rot_spacing = new CheckBox { Text = Localization.LocalizeString("Use rotation spacing", 2700) };
      chk_rot_spacing.BindDataContext(c => c.Checked, (ArrayCurveAdvancedViewModel m) => m.UseRotationSpacing);

      var lbl_pitch_settings = new Label { Text = Localization.LocalizeString("Pitch", 2701) };
      var slider_pitch = new Slider(this, false) { Decimals = 0, DynamicDecimals = true };
      if (HostUtils.RunningOnOSX)
        slider_pitch.Height = -1;
      // Only the pitch slider draws arrows.
      slider_pitch.DrawArrows = true;
      slider_pitch.SetMinMax(0.0, 360.0);
      slider_pitch.BindDataContext(c => c.Value1, (ArrayCurveAdvancedViewModel m) => m.PitchDegrees);

      var lbl_roll_settings = new Label { Text = Localization.LocalizeString("Roll", 2702) };
      var slider_roll = new Slider(this, false) { Decimals = 0, DynamicDecimals = true };
      if (HostUtils.RunningOnOSX)
        slider_roll.Height = -1;
      slider_roll.SetMinMax(0.0, 360.0);
      slider_roll.BindDataContext(c => c.Value1, (ArrayCurveAdvancedViewModel m) => m.RollDegrees);

      // One row of U, V and N fields, each with its label, followed by the percent toggle; the
      // three fields share the stretch.
      var tbl_offset_rotation_controls = new TableLayout
      {
        Spacing = new Size(2, 1),
        Padding = new Padding(0, HostUtils.RunningOnOSX ? 0 : 2, 0, 0),
        Rows =
        {
          new TableRow(new TableCell(lbl_u_offset, false), new TableCell(num_u_offset, true), new TableCell(lbl_v_offset, false), new TableCell(num_v_offset, true), new TableCell(lbl_n_offset, false), new TableCell(num_n_offset, true), new TableCell(pbtn_percent_setting, false)),
        },
      };
      var slider_col_spacing = new TableLayout { Spacing = default_padding };
      slider_col_spacing.Rows.Add(new TableRow(new TableCell(slider_rotation, false)));

      // Rows of the Transform Adjustments section in order: rotation, pitch, roll, then the
      // offsets row.
      var layout_offsets = new TableLayout
      {
        Spacing = section_spacing,
        Padding = section_padding,
        Rows =
        {
          new TableRow(new TableCell(lbl_rotation_settings, false), new TableCell(slider_rotation, false)),
          new TableRow(new TableCell(lbl_pitch_settings, false), new TableCell(slider_pitch, false)),
          new TableRow(new TableCell(lbl_roll_settings, false), new TableCell(slider_roll, false)),

          new TableRow(new TableCell(lbl_offset_panel, false), new TableCell(tbl_offset_rotation_controls, false)),
        },
      };

      var stack_offsets = new TableLayout { Spacing = inner_spacing };
      stack_offsets.Rows.Add(new TableRow(new TableCell(layout_offsets)));

      // end "Offsets" layout ================================================

      // Transform Adjustments ("Delta transform count")
      var lbl_transform_count = new Label();
      // Label text is bound to the view model's TransformCount, so it updates whenever the view
      // model raises that property.
      lbl_transform_count.BindDataContext(c => c.Text, (ArrayCurveAdvancedViewModel m) => m.TransformCount);

      // END Transform Adjustments ("Delta transform count")
      m_btn_match.Click += (_, _) => this.PushPickButton((_, _) => Match());
      
      // Placed in the command dialog's ButtonOptions area rather than in the content stack; the 70
      // px right padding keeps it to the left.
      ButtonOptions = new TableLayout
      {
        Padding = button_padding,
        Rows =
        {
          new TableRow(m_btn_match),
        },
      };

      var expander_selection = new Expander
      {
        Header = Localization.LocalizeString("Curve Selection", 2662), Content = stack_sizing, Expanded = true,
      };
      // Each expander resizes the dialog after it is expanded or collapsed, so the window grows or
      // shrinks with its content.
      expander_selection.ExpandedChanged += (_, _) => SyncSizeToPreferred();

      var expander_object_selection = new Expander
      {
        Header = Localization.LocalizeString("Object Selection", 2655), Content = stack_selection, Expanded = true,
      };
      expander_object_selection.ExpandedChanged += (_, _) => SyncSizeToPreferred();

      var expander_size = new Expander
      {
        Header = Localization.LocalizeString("Sizes", 3631), Content = size_control_layout, Expanded = true,
      };
      expander_size.ExpandedChanged += (_, _) => SyncSizeToPreferred();

      var expander_object_count = new Expander
      {
        Header = Localization.LocalizeString("Object Count and Spacing", 2672), Content = stack_spacing, Expanded = true,
      };
      expander_object_count.ExpandedChanged += (_, _) => SyncSizeToPreferred();

      var expander_orientation = new Expander
      {
        Header = Localization.LocalizeString("Orientation", 2677), Content = stack_orientation, Expanded = true,
      };
      expander_orientation.ExpandedChanged += (_, _) => SyncSizeToPreferred();

      var expander_offset = new Expander
      {
        Header = Localization.LocalizeString("Transform Adjustments", 2694), Content = stack_offsets, Expanded = true,
      };
      expander_offset.ExpandedChanged += (_, _) => SyncSizeToPreferred();

      // The display order differs from the build order: Curve Selection, Object Selection, Object
      // Count and Spacing, Orientation, Sizes, Transform Adjustments, then the transform count
      // label.
      var stack = new TableLayout
      {
        Padding = new Padding(2, 1, 2, 1),
        Spacing = new Size(0, 2),
        Rows = { new TableRow(new TableCell(expander_selection)), new TableRow(new TableCell(expander_object_selection)), new TableRow(new TableCell(expander_object_count)), new TableRow(new TableCell(expander_orientation)), new TableRow(new TableCell(expander_size)), new TableRow(new TableCell(expander_offset)), new TableRow(new TableCell(lbl_transform_count)), },
      };

      // Lays out the tree once before it is returned as Content.
      stack.UpdateLayout();

      return stack;
    }

    /// <summary>
    /// Recursive post-order walk: each container's children are laid out before the container
    /// itself, so parents measure children that are already up to date.
    /// </summary>
    static void UpdateLayoutDeep(Control control)
    {
      if (control is Container container)
      {
        foreach (var child in container.Controls)
          UpdateLayoutDeep(child);
      }

      control.UpdateLayout();
    }

    /// <summary>
    /// Fits the client area to the content's preferred size, with width capped at 450. Called after
    /// load and after any expander change.
    /// </summary>
    void SyncSizeToPreferred()
    {
      if (IsDisposed)
        return;

      var content = Content;
      if (content == null)
        return;

      // A deep layout first, so GetPreferredSize reflects current visibility and expander states.
      UpdateLayoutDeep(content);

      var size = content.GetPreferredSize();
      // Example: a preferred size of 480.2 by 612.3 with padding of 4 each way gives height 613 +
      // 4 = 617 and width min(450, 481 + 4) = 450.
      var height = (int)Math.Ceiling(size.Height) + Padding.Vertical;
      var width = Math.Min(450, (int)Math.Ceiling(size.Width) + Padding.Horizontal);

      // Platform not ready to do layout yet
      if (height <= 0)
        return;

      // A non-positive width falls back to 450, and ClientSize is set only when it differs, which
      // avoids redundant resizes.
      var newSize = new Size(width > 0 ? width : 450, height);
      if (ClientSize != newSize)
        ClientSize = newSize;
    }

    /// <summary>
    /// Removes the global Escape handler so the application-wide event no longer references a
    /// closed dialog, then turns off the preview before the base class closes.
    /// </summary>
    protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
    {
      if (m_escape_handler is not null)
      {
        RhinoApp.EscapeKeyPressed -= m_escape_handler;
        m_escape_handler = null;
      }

      // Disabling the conduit, clearing grips and redrawing the views removes the on-screen
      // preview of the array.
      if (ViewModel is not null && ViewModel.Conduit is not null)
      {
        ViewModel.Conduit.Enabled = false;
        ViewModel.ClearGrips();
        ViewModel.Document?.Views.Redraw();
      }

      base.OnClosing(e);
    }

    /// <summary>
    /// Delegates to the view model; the null-conditional skips the call if ViewModel is null.
    /// </summary>
    void Match()
    {
      ViewModel?.Match();
    }
  }
}
