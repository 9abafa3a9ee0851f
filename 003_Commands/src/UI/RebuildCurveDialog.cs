/*
 * Builds and runs the options dialog for rebuilding curves. ShowDialog receives a native options
 * pointer through named parameters, wraps it in RebuildCurveOptions, builds the controls in
 * CreateUI and shows them semi-modally over the main window. Each control handler writes its value
 * into that shared options object and then calls the local UpdatePreview, which reads back the
 * computed output figures and refreshes the summary labels and the pass or fail icon. The chosen
 * rebuild method is held in a local captured by the handlers, and a flag stops the minimum point
 * count handler and the degree handler from looping. The outcome returns as the "result"
 * parameter, which stays Failure until OK or Cancel sets it, and the native options are released
 * once the dialog returns.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Geometry;
using Rhino.Commands;
using Rhino.UI;
using Rhino;

using Rhino.Runtime;
using Rhino.UI.Controls;
using Rhino.Resources;
using System.Globalization;
using Slider = Rhino.UI.Controls.Slider;

namespace Commands.UI
{
  /// <summary>
  /// Holds only static members and no instance is created here; its type is the key under which the
  /// dialog's window position is saved and restored.
  /// </summary>
  class RebuildCurveDialog
  {
        /// <summary>
        /// Reads the "options" pointer, builds and shows the dialog, and reports back through
        /// "result". The order matters: result is preset to Failure so an early return or an
        /// unhandled close reports failure, the initial preview is queued so it runs once the
        /// dialog is live, and the native options are released only after ShowSemiModal returns.
        /// </summary>
        static public void ShowDialog(object sender, NamedParametersEventArgs args)
        {

            // Default result is failure until we know dialog has been OKed.
            args.Set("result", (int)Rhino.Commands.Result.Failure);

            // Get options passed from the command
            bool gotOptions = args.TryGetUnmangedPointer("options", out var optionsUnmanagedPointer);
            // A missing or zero pointer leaves the result as Failure and shows nothing, since
            // RebuildCurveOptions needs a native object to wrap.
            if (!gotOptions || (optionsUnmanagedPointer == IntPtr.Zero))
                return;

            // This one wrapper is shared by ShowDialog and every handler built in CreateUI; all
            // edits and preview values go through it.
            var options = new RebuildCurveOptions(optionsUnmanagedPointer);

            // Create the actual UI and pass the arg to continue setting the result afterwards.
            TableLayout ui = CreateUI(options, args, out Action onInitialPreviewCalculated);

            // DefaultButton and AbortButton are found by the IDs given to the buttons in CreateUI,
            // so both IDs must stay in step with these lookups.
            var dialog = new Dialog
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.DefaultDialog),
                Title = Localization.LocalizeString("Rebuild", 1498),
                Content = ui,
                DefaultButton = ui.FindChild<Button>("btnOK"),
                AbortButton = ui.FindChild<Button>("btnCancel"),
                AutoSize = true,
            };

            dialog.UseRhinoStyle();
            // Position is restored before showing and saved in Closing, both keyed by the class
            // type, so the dialog reopens where it was last closed.
            dialog.RestorePosition(typeof(RebuildCurveDialog));
            dialog.Closing += (s, e) =>
            {
                dialog.SavePosition(typeof(RebuildCurveDialog));
            };

            // Get the document passed from the command
            RhinoDoc doc =  RhinoDoc.FromRuntimeSerialNumber((uint)options.RhinoDocumentSerialNumber);

            dialog.DefaultButton.Focus();
            // Calculate the initial input degree, span count, and point count
            // and update the dialog accordingly but after dialog is live.
            Application.Instance.AsyncInvoke(() =>
            {
                // Runs from the UI loop after the dialog is showing; the callback from CreateUI
                // then reloads the point count box and refreshes the labels with the freshly
                // calculated values.
                options.CalculateInitialPreview();
                onInitialPreviewCalculated();
            });

      // When this call returns, the native options are released, so the handlers that captured
      // options must not run after that point.
      dialog.ShowSemiModal(doc, RhinoEtoApp.MainWindow);

            // release RebuildCurveOptions object
            options.ReleaseIntPtr();
    }

    /// <summary>
    /// Creates each control, wires its handler to the shared options object and returns the root
    /// layout. The out action lets ShowDialog refresh the point count and labels after
    /// options.CalculateInitialPreview has run; the labels are also filled once here, before the
    /// dialog is shown.
    /// </summary>
    static TableLayout CreateUI(RebuildCurveOptions options, NamedParametersEventArgs args, out Action onInitialPreviewCalculated)
    {
      // Set by the minimum point count handler around its write to the degree box, so the degree
      // handler, which that write can raise, returns early instead of reloading the range boxes
      // from options.
      bool dontProcessUpdate = false;

      // Starts with the current maximum deviation in G6 form; UpdatePreview rewrites it with
      // invariant culture formatting before the dialog appears.
      var messageLabel = new SecondaryLabel {
        Text = options.CurrentOutputMaximumDeviation.ToString("G6")
      };
      // The same label under a second name; UpdatePreview writes the deviation through this one.
      var lblMaxDeviationResult = messageLabel;
      lblMaxDeviationResult.Width = 100;

      // The input and output summary labels start empty and are filled only by UpdatePreview.
      var lblInputPointCount = new SecondaryLabel();
      var lblOutputPointCount = new SecondaryLabel();
      var lblInputDegree = new SecondaryLabel();
      var lblOutputDegree = new SecondaryLabel();
      var lblOutputSpanCount = new SecondaryLabel{ Width = 100 };
      var lblInputSpanCount = new SecondaryLabel();

      // A point count of zero selects tolerance mode: PointCount 0 gives ToTolerance and radio
      // index 1, while PointCount 10 gives ByPointCount and index 0. The handlers capture this
      // local and the radio handler changes it, so its value when an event fires decides their
      // branch.
      RebuildMethod rebuildMethod = options.PointCount == 0 ? RebuildMethod.ToTolerance : RebuildMethod.ByPointCount;

      // Item order is tied to the code: index 0 means by point count and index 1 means to
      // tolerance, both here and in the selection handler and the visibility setup.
      var rbRebuildMethod = new RadioButtonList
      {
          Padding = new Padding(0, 0, 0, 5),
          Spacing = new Size(0, 5),
          DataStore = new string[] { Localization.LocalizeString("Rebuild by point count", 1499), Localization.LocalizeString("Rebuild to tolerance", 1500) },
          SelectedIndex = options.PointCount == 0 ? 1 : 0,
          Orientation = Orientation.Vertical
      };


      // Each numeric box commits on focus loss, on value change and on Enter; the OK handler
      // flushes anything still pending. Point count limits come from the options object.
      var stPtCount = new NumericUpDownWithUnitParsing() { Width = 100, DecimalPlaces = 0, Increment = 1.0, Value = options.PointCount, MinValue = options.MinimumPointCountLimit, MaxValue = options.MaximumPointCountLimit, WantReturn = true };
      stPtCount.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnFocusLoss | NumericUpDownWithUnitParsingUpdateMode.OnValueChanged | NumericUpDownWithUnitParsingUpdateMode.OnEnter;
      var stPtCountMin = new NumericUpDownWithUnitParsing() { Width = 100, DecimalPlaces = 0, Increment = 1.0, Value = options.MinimumPointCount, MinValue = options.MinimumPointCountLimit, MaxValue = options.MaximumPointCountLimit, WantReturn = true };
      stPtCountMin.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnFocusLoss | NumericUpDownWithUnitParsingUpdateMode.OnValueChanged | NumericUpDownWithUnitParsingUpdateMode.OnEnter;
      // The maximum box gets no lower bound here; it receives one only when the minimum box
      // changes, set to the minimum plus one.
      var stPtCountMax = new NumericUpDownWithUnitParsing() { Width = 100, DecimalPlaces = 0, Increment = 1.0, Value = options.MaximumPointCount, MaxValue = options.MaximumPointCountLimit, WantReturn = true };
      stPtCountMax.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnFocusLoss | NumericUpDownWithUnitParsingUpdateMode.OnValueChanged | NumericUpDownWithUnitParsingUpdateMode.OnEnter;
      // Tolerance is bounded only below, by zero; it feeds both SetPointCountRange and the pass or
      // fail comparison in UpdatePreview.
      var stTolerance = new NumericUpDownWithUnitParsing() { Width = 100, DecimalPlaces = 4, Increment = 0.001, Value = options.PointCountRangeTolerance, MinValue = 0.0, MaxValue = double.MaxValue, WantReturn = true };
      stTolerance.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnFocusLoss | NumericUpDownWithUnitParsingUpdateMode.OnValueChanged | NumericUpDownWithUnitParsingUpdateMode.OnEnter;

      // Both icons are loaded once and swapped into the panel by UpdatePreview; the panel starts
      // with the pass icon.
      Icon imgPass = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckPassSvg, new Size(16,16));
      Icon imgFail = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckFailSvg, new Size(16, 16));

      var passOrFailMark = new Eto.Forms.Panel()
      {
        Content = imgPass
      };

      var stDegree = new NumericUpDownWithUnitParsing() { Width = 100, DecimalPlaces = 0, Increment = 1.0, Value = options.Degree, MinValue = options.MinimumDegreeLimit, MaxValue = options.MaximumDegreeLimit, WantReturn = true };
      stDegree.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnFocusLoss | NumericUpDownWithUnitParsingUpdateMode.OnValueChanged | NumericUpDownWithUnitParsingUpdateMode.OnEnter;
      // The degree is locked while SubD output is on, since the SubD handler pins it at 3.
      stDegree.Enabled = !options.SubDFriendly;

      var cbPreserveTangents = new CheckBox() { Text = Localization.LocalizeString("Preserve end tangents", 1543) };
      // Checked only when the options ask for position and tangent matching; unchecking stores no
      // matching at all.
      cbPreserveTangents.Checked = (options.TangentMatching == RebuildCurveTangentMatching.PositionAndTangent);
      cbPreserveTangents.CheckedChanged += (s, e) =>
      {
        // In point count mode the count box is reloaded from options.PointCount after the change,
        // so it shows whatever count the options now report.
        options.TangentMatching = cbPreserveTangents.Checked.Value ? RebuildCurveTangentMatching.PositionAndTangent : RebuildCurveTangentMatching.None;
        if (rebuildMethod == RebuildMethod.ByPointCount)
        {
          stPtCount.Value = options.PointCount;
        }
        UpdatePreview();
      };
      cbPreserveTangents.Enabled = options.TangentMatchingPermitted;

      stPtCount.ValueChanged += (s, e) =>
      {
        // Stores the count, then copies options.Degree back into the degree box so the box matches
        // what the options object now reports.
        options.PointCount = (int)stPtCount.Value;
        stDegree.Value = options.Degree;
        // Below four points, tangent preservation is cleared in both the checkbox and the options:
        // a count of 3 clears it, and a count of 4 keeps it.
        if (stPtCount.Value < 4)
        {
          cbPreserveTangents.Checked = false;
          options.TangentMatching = RebuildCurveTangentMatching.None;
        }

        UpdatePreview();
      };

      stPtCountMin.ValueChanged += (s, e) =>
      {
        // The flag brackets only the degree write, so the degree handler that this write can
        // trigger returns before reloading the range boxes.
        dontProcessUpdate = true;
        // Caps the degree from the new minimum. With a lower limit of 3 the degree may equal the
        // minimum count; otherwise it stays at least one below it. For example, limit 4, minimum 6
        // and degree 7 gives degree 5, while limit 3, minimum 3 and degree 5 gives degree 3.
        if (stPtCountMin.MinValue == 3)
          stDegree.Value = Math.Min(stPtCountMin.Value, stDegree.Value);
        else
          stDegree.Value = Math.Min(stPtCountMin.Value - 1, stDegree.Value);
        dontProcessUpdate = false;
        // Keeps the maximum above the minimum before the range is sent to options: a minimum of 6
        // makes 7 the lowest allowed maximum.
        stPtCountMax.MinValue = stPtCountMin.Value + 1;
        options.SetPointCountRange((int)stPtCountMin.Value, (int)stPtCountMax.Value, stTolerance.Value);
        UpdatePreview();
      };
      stPtCountMax.ValueChanged += (s, sea) =>
      {
        // Maximum and tolerance edits send the full range and tolerance each time, reading the
        // other two values straight from their boxes.
        options.SetPointCountRange((int)stPtCountMin.Value, (int)stPtCountMax.Value, stTolerance.Value);
        UpdatePreview();
      };
      stTolerance.ValueChanged += (s, e) =>
      {
        options.SetPointCountRange((int)stPtCountMin.Value, (int)stPtCountMax.Value, stTolerance.Value);
        UpdatePreview();
      };
      stDegree.ValueChanged += (s, se) =>
      {
        // In point count mode the count box is refreshed from options after the degree change. In
        // tolerance mode the minimum and maximum boxes are refreshed instead, unless the flag
        // shows the change came from the minimum handler.
        options.Degree = (int)stDegree.Value;
        if (rebuildMethod == RebuildMethod.ByPointCount)
        {
          stPtCount.Value = options.PointCount;
        }
        else
        {
          // Skip the update when the degree was changed by the minimum point count handler, which
          // clears the flag itself once its write is done.
          if (dontProcessUpdate == true)
          { 
            // Returning here also skips UpdatePreview, which the minimum handler calls itself
            // after clearing the flag.
            return;
          }
          stPtCountMin.Value = options.MinimumPointCount;
          stPtCountMax.Value = options.MaximumPointCount;
        }
        UpdatePreview();
      };


      var cbSubDFriendly = new CheckBox() { Text = Localization.LocalizeString("Rebuild as SubD curve", 2213) };
      cbSubDFriendly.Checked = options.SubDFriendly;
      cbSubDFriendly.CheckedChanged += (s, e) =>
      {
        // A null check state counts as unchecked. Turning SubD on forces degree 3 in both the
        // options and the box; turning it off keeps the degree and only unlocks the box.
        options.SubDFriendly = cbSubDFriendly.Checked ?? false;
        if (cbSubDFriendly.Checked ?? false)
        {
          options.Degree = 3;
          stDegree.Value = 3;
        }
        stDegree.Enabled = !options.SubDFriendly;
        UpdatePreview();
      };

      // Both sliders run from 0 to 5 in whole steps; positions convert to and from the options'
      // intensity values through IntensityToInt and IntToIntensity.
      var sliderSmoothing = new Slider() { Width = 100 };
      sliderSmoothing.SetMinMax(0, 5);
      sliderSmoothing.ShowSettings = false;
      sliderSmoothing.Value1 = 0;
      sliderSmoothing.Decimals = 0;
      sliderSmoothing.Value1 = options.IntensityToInt(options.SmoothingIntensity);
      sliderSmoothing.PropertyChanged += (s, se) =>
      {
        Slider sender = s as Slider;
        if (sender == null)
          return;
        if (sender.Value1.HasValue == false)
          return;
        // Only the end of a change is committed, so intermediate slider positions don't recompute
        // the preview; a non-slider sender or a missing value is ignored.
        if (se.PropertyName.Equals("OnEndChanged"))
        {
          int value = (int)sender.Value1.Value;
          options.SmoothingIntensity = options.IntToIntensity(value);
          UpdatePreview();
        }
      };
      var sliderUniformity = new Slider() { Width = 100 };
      sliderUniformity.SetMinMax(0, 5);
      sliderUniformity.ShowSettings = false;
      sliderUniformity.Value1 = 0;
      sliderUniformity.Decimals = 0;
      sliderUniformity.Value1 = options.IntensityToInt(options.UniformityIntensity);
      sliderUniformity.PropertyChanged += (s, se) =>
      {
        Slider sender = s as Slider;
        if (sender == null)
          return;
        if (sender.Value1.HasValue == false)
          return;
        // Same rule as the smoothing slider: only an OnEndChanged notification with a value stores
        // the uniformity and refreshes the preview.
        if (se.PropertyName.Equals("OnEndChanged"))
        {
          int value = (int)sender.Value1.Value;
          options.UniformityIntensity = options.IntToIntensity(value);
          UpdatePreview();
        }
      };

      // Five kink splitting choices; the selected index maps to and from the options value through
      // KinkSplittingToInt and IntToKinkSplitting, so the list order must match those mappings.
      var ddKinkSplitting = new DropDown
      {
        DataStore = new string[] { Localization.LocalizeString("None", 1585), Localization.LocalizeString("G1", 1597),
             Localization.LocalizeString("G2 large", 1603), Localization.LocalizeString("G2 medium", 1605), Localization.LocalizeString("G2 small", 1606) },
        Width = 100,
        SelectedIndex = options.KinkSplittingToInt(options.KinkSplitting)
      };
      ddKinkSplitting.SelectedIndexChanged += (s, e) =>
      {
        // As with the other rebuild settings, point count mode reloads the count box from options
        // before the preview is refreshed.
        options.KinkSplitting = options.IntToKinkSplitting(ddKinkSplitting.SelectedIndex);
        if (rebuildMethod == RebuildMethod.ByPointCount)
        {
          stPtCount.Value = options.PointCount;
        }
        UpdatePreview();
      };

      // The dropdown, the kink angle box and both of their labels share the KinkSplittingPermitted
      // switch.
      ddKinkSplitting.Enabled = options.KinkSplittingPermitted;

      // The kink angle is entered in degrees with one decimal and is limited to 0 through 180.
      var stKinkAngle = new NumericUpDownWithUnitParsing() { Width = 100, DecimalPlaces = 1, Increment = 1.0, Value = options.KinkAngleDegrees, MinValue = 0, MaxValue = 180, WantReturn = true };
      stKinkAngle.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnFocusLoss | NumericUpDownWithUnitParsingUpdateMode.OnValueChanged | NumericUpDownWithUnitParsingUpdateMode.OnEnter;
      stKinkAngle.ValueChanged += (s, e) =>
      {
        options.KinkAngleDegrees = stKinkAngle.Value;
        if (rebuildMethod == RebuildMethod.ByPointCount)
        {
          stPtCount.Value = options.PointCount;
        }
        UpdatePreview();
      };
      stKinkAngle.Enabled = options.KinkSplittingPermitted;

      var lblKinkSplitting = new Label() { Text = Localization.LocalizeString("Kink splitting", 1607), ToolTip = Localization.LocalizeString("Splitting can be done at\ntangency breaks or\nat curvature changes", 1602) };
      lblKinkSplitting.Enabled = options.KinkSplittingPermitted;

      var lblKinkAngle = new Label() { Text = Localization.LocalizeString("Kink angle", 1752) };
      lblKinkAngle.Enabled = options.KinkSplittingPermitted;

      var cbDeleteInputCurves = new CheckBox() { Text = Localization.LocalizeString("Delete input", 1753)};
      cbDeleteInputCurves.Checked = options.DeleteInputCurves;
      cbDeleteInputCurves.CheckedChanged += (s, e) =>
      {
        // These three checkboxes only store their flag in options and don't refresh the preview; a
        // null state stores false.
        options.DeleteInputCurves = cbDeleteInputCurves.Checked ?? false;
      };

      var cbCreateOnCurrentLayer = new CheckBox() { Text = Localization.LocalizeString("Create new object on current layer", 1604) };
      cbCreateOnCurrentLayer.Checked = options.OutputToCurrentLayer;
      cbCreateOnCurrentLayer.CheckedChanged += (s, e) =>
      {
        options.OutputToCurrentLayer = cbCreateOnCurrentLayer.Checked ?? false;
      };

      var cbShowControlPoints = new CheckBox() { Text = Localization.LocalizeString("Show control points", 4220) };
      cbShowControlPoints.Checked = options.ShowControlPoints;
      cbShowControlPoints.CheckedChanged += (s, e) =>
      {
        options.ShowControlPoints = cbShowControlPoints.Checked ?? false;
      };

      var padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Default);
      var spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Default);

      // Only one of these two tables is visible at a time, chosen by the radio selection; the
      // tolerance row also carries the pass or fail icon between its label and its box.
      var tblPointCount = new TableLayout() { Spacing = spacing, Rows = { new TableRow(new Label { Text = Localization.LocalizeString("Point count", 2724) }, null, stPtCount) } };
      var tblTolerance = new TableLayout() { Spacing = spacing,
        Rows =
        {
          new TableRow(new Label{Text = Localization.LocalizeString("Min point count", 2726)}, null, stPtCountMin),
          new TableRow(new Label{Text = Localization.LocalizeString("Max point count", 2806)}, null, stPtCountMax),
          new TableRow(new Label{Text = Localization.LocalizeString("Tolerance", 1608)},
            new TableLayout(){ Rows = { null, new TableRow(null, passOrFailMark), null } },
            stTolerance)
        }
      };

      // Switching modes updates the captured rebuildMethod, swaps the visible table and
      // resynchronises options before refreshing.
      rbRebuildMethod.SelectedIndexChanged += (s, e) =>
      {
        if (rbRebuildMethod.SelectedIndex == 0)
        {
          rebuildMethod = RebuildMethod.ByPointCount;
          tblPointCount.Visible = true;
          tblTolerance.Visible = false;
          // Point count mode starts from the current maximum count, so a range of 6 to 12 gives a
          // point count of 12; the box then shows the value options keep.
          options.PointCount = (int)stPtCountMax.Value;
          stPtCount.Value = (double)options.PointCount;
        }
        else
        {
          rebuildMethod = RebuildMethod.ToTolerance;
          tblPointCount.Visible = false;
          tblTolerance.Visible = true;
          // Tolerance mode reloads the range boxes from options, sends that range with the current
          // tolerance, then reads the tolerance back from options into its box.
          stPtCountMin.Value = (double)options.MinimumPointCount;
          stPtCountMax.Value = (double)options.MaximumPointCount;
          options.SetPointCountRange((int)stPtCountMin.Value, (int)stPtCountMax.Value, stTolerance.Value);
          stTolerance.Value = options.PointCountRangeTolerance;
        }
        UpdatePreview();
      };
      // Initial visibility follows the radio index set from PointCount; the handler above covers
      // only later changes.
      tblPointCount.Visible = rbRebuildMethod.SelectedIndex == 0;
      tblTolerance.Visible = rbRebuildMethod.SelectedIndex == 1;

      // These IDs are what ShowDialog searches for to set DefaultButton and AbortButton.
      var btnOK = new Button { ID = "btnOK", Text = Localization.LocalizeString("OK", 1609) };
      var btnCancel = new Button { ID = "btnCancel", Text = Localization.LocalizeString("Cancel", 1610) };
      var btnHelp = new Button { Text = Localization.LocalizeString("Help", 1611) };
      btnHelp.Click += (s, e) => RhinoHelp.Show("commands/rebuild.htm");

      // Rows run top to bottom: method, mode table, degree, options, sliders, kink settings,
      // output flags, the input versus output summary, then buttons. The final null row takes the
      // spare height. On macOS the button row is Cancel then OK with no Help; elsewhere it is OK,
      // Cancel, Help.
      var layout = new TableLayout
      {
                Padding = padding,
                Spacing = spacing,
                Rows =
                {
                    new TableRow(rbRebuildMethod),
                    new TableRow(new TableLayout(){ Spacing=new Size(0, 0), Rows={ tblPointCount, tblTolerance }}),
                    {
                      new TableLayout{ Spacing=spacing, Rows={new TableRow(new Label{Text=Localization.LocalizeString("Degree", 1612)}, null, null, stDegree)} }
                    },
                    new TableRow(cbPreserveTangents),
                   new TableRow(cbSubDFriendly),
                   new TableRow(""),
                    new TableRow(new TableLayout{ Spacing = spacing, Rows = {
                      new TableRow{ Cells = {new Label{Text=Localization.LocalizeString("Smoothing", 1613)}, null, sliderSmoothing } },
                      new TableRow{ Cells = { new Label { Text = Localization.LocalizeString("Uniformity", 1709) }, null, sliderUniformity } }} }),
                    new TableRow(new TableLayout(){ Spacing = spacing, Rows={new TableRow{ Cells = { lblKinkSplitting, null, ddKinkSplitting } }}}),
                    new TableRow(new TableLayout(){ Spacing = spacing, Rows={new TableRow{ Cells = { lblKinkAngle, null, null, stKinkAngle } }}}),
                   new TableRow(""),
                   new TableRow(cbShowControlPoints),
                    new TableRow(cbDeleteInputCurves),
                    new TableRow(cbCreateOnCurrentLayer),
                   new TableRow(""),
                    new TableRow(new TableLayout{ Spacing = spacing, Rows = {
                      new TableRow{ Cells = { null, new SecondaryLabel(Localization.LocalizeString("Input", 1710)), new SecondaryLabel(Localization.LocalizeString("Output", 1711)) }},
                      new TableRow{ Cells = { new SecondaryLabel(Localization.LocalizeString("Points", 1750)), lblInputPointCount, lblOutputPointCount }},
                      new TableRow{ Cells = { new SecondaryLabel(Localization.LocalizeString("Degree", 1751)), lblInputDegree, lblOutputDegree }},
                      new TableRow{ Cells = { new SecondaryLabel(Localization.LocalizeString("Span count", 2808)), lblInputSpanCount, lblOutputSpanCount }},
                      new TableRow{ Cells = { new SecondaryLabel(Localization.LocalizeString("Max deviation", 2832)), null, lblMaxDeviationResult }}
                    }}),
                    new TableRow(""),
                    new TableRow(new TableLayout{
                      Spacing = spacing,
                      Rows=
                      {
                        HostUtils.RunningOnOSX ? new TableRow(null, btnCancel, btnOK) :
                            new TableRow(null, btnOK, btnCancel, btnHelp)
                      }
                    })
                    ,
                    null
                }
      };

      // Values typed but not yet committed are first flushed into options; then the result becomes
      // Success and the dialog is closed and disposed.
      btnOK.Click += (s, e) =>
      {
        // Flush any pending event on NumericUpDownWithUnitParsing controls, that might have been pending
        // to be invoked on possible focus lost. Since all changes are live updating, there is not a risk
        // that a final focus loss adds a value or a unit to the control that wasn't considered while
        // calculating the rebuild operation.
        stPtCount.FlushPendingChangeEvents();
        stPtCountMin.FlushPendingChangeEvents();
        stPtCountMax.FlushPendingChangeEvents();
        stTolerance.FlushPendingChangeEvents();
        stDegree.FlushPendingChangeEvents();
        stKinkAngle.FlushPendingChangeEvents();

        args.Set("result", (int)Rhino.Commands.Result.Success);
        (btnOK.ParentWindow as Dialog)?.Close();

        if (btnOK.ParentWindow is Dialog dialog)
          dialog.Dispose();
      };

      btnCancel.Click += (s, e) =>
      {
        // Cancel reports Cancel and closes without disposing; closing the window any other way
        // leaves the Failure set in ShowDialog.
        args.Set("result", (int)Rhino.Commands.Result.Cancel);
        var dialog = btnCancel.ParentWindow as Dialog;
        if (dialog == null) return;
        dialog.Close();

      };
      // Need to do one manual update the first time, when the dialog's controls are initializing the right preview
      // is shown.
      Action initialUpdatePreview = () =>
      {
        // Invoked through the out parameter after CalculateInitialPreview; in point count mode it
        // reloads the count box from the freshly calculated options before refreshing.
        if (rebuildMethod == RebuildMethod.ByPointCount)
        {
          stPtCount.Value = options.PointCount;
        }

        UpdatePreview();
      };
      onInitialPreviewCalculated = initialUpdatePreview;
      // Fills the labels and icon once from the options as they stand before the initial preview
      // calculation.
      UpdatePreview();

      return layout;

      // A local function shared by all handlers. It reads options and writes only the labels and
      // the icon, never options, so it can be called after any change.
      void UpdatePreview()
      {
        // Passes when the computed maximum deviation is within the tolerance box value: 0.0008
        // against 0.001 passes and 0.002 fails. The comparison uses the box value in either mode.
        passOrFailMark.Content = options.CurrentOutputMaximumDeviation <= stTolerance.Value ? imgPass : imgFail;

        // Update simple UI labels
        var pointCountRange = options.InputPointCountRange;
        // Each range shows as one number when both ends match and as "a to b" otherwise, so [4, 4]
        // shows 4 and [4, 9] shows 4 to 9. The same rule applies to every range label below.
        if (pointCountRange[0] == pointCountRange[1])
        {
          lblInputPointCount.Text = string.Format("{0}", pointCountRange[0]);
        }
        else
        {
          lblInputPointCount.Text = string.Format("{0} to {1}", pointCountRange[0], pointCountRange[1]);
        }

        var outPutPointCountRange = options.CurrentOutputPointCountRange;
        if (outPutPointCountRange[0] == outPutPointCountRange[1])
        {
          lblOutputPointCount.Text = string.Format("{0}", outPutPointCountRange[0]);
        }
        else
        {
          lblOutputPointCount.Text = string.Format("{0} to {1}", outPutPointCountRange[0], outPutPointCountRange[1]);
        }

        var inputDegreeRange = options.InputDegreeRange;
        if (inputDegreeRange[0] == inputDegreeRange[1])
        {
          lblInputDegree.Text = string.Format("{0}", inputDegreeRange[0]);
        }
        else
        {
          lblInputDegree.Text = string.Format("{0} to {1}", inputDegreeRange[0], inputDegreeRange[1]);
        }

        // The output degree is a single value taken from options, not a range.
        lblOutputDegree.Text = string.Format("{0}", options.Degree);

        var inputSpanCountRange = options.InputSpanCountRange;
        if (inputSpanCountRange[0] == inputSpanCountRange[1])
        {
          lblInputSpanCount.Text = string.Format("{0}", inputSpanCountRange[0]);
        }
        else
        {
          lblInputSpanCount.Text = string.Format("{0} to {1}", inputSpanCountRange[0], inputSpanCountRange[1]);
        }

        var outPutSpanCountRange = options.CurrentOutputSpanCountRange;
        if (outPutSpanCountRange[0] == outPutSpanCountRange[1])
        {
          lblOutputSpanCount.Text = string.Format("{0}", outPutSpanCountRange[0]);
        }
        else
        {
          lblOutputSpanCount.Text = string.Format("{0} to {1}", outPutSpanCountRange[0], outPutSpanCountRange[1]);
        }

        // Invariant culture with G6 keeps six significant digits and a period separator, so
        // 0.000123456789 shows as 0.000123457.
        lblMaxDeviationResult.Text = string.Format(CultureInfo.InvariantCulture, "{0:G6}", options.CurrentOutputMaximumDeviation);
      } // end void UpdatePreview()
    } // end CreateUI()

    /// <summary>
    /// The two modes chosen by the radio list, matching indices 0 and 1 in that order.
    /// </summary>
    enum RebuildMethod
    {
      ByPointCount, ToTolerance
     
    }
  } // end class RebuildCurveDialog
} // end namespace
