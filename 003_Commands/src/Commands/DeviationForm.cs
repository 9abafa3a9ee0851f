/*
 * Shows a fitted result's deviation statistics, colour legend and fit options, all bound to a
 * DeviationAnalysis. Edits that only affect display are written straight into the analysis through
 * Change, followed by a viewport redraw. Edits that affect the fit become FitRequest values in
 * m_posted, which the command drains with TakeRequest or TakeReadyRequest. The command pushes its
 * state back through ShowOptions, and the analysis's Changed event refreshes the controls.
 * m_bUpdating keeps the events raised while UpdateControls writes values from being taken as user
 * edits.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands
{
  // A modeless panel that shows the deviation of a fitted curve or surface from
  // its input and lets the input be refit with different controls. Changes that
  // need the command are queued here and taken by the command's own loop.
  internal sealed class DeviationForm : Form
  {
    readonly DeviationAnalysis m_analysis;
    readonly DeviationDisplay m_display;
    /// <summary>
    /// Only the runtime serial number is kept, so every redraw looks the document up again, and the
    /// ?. call skips the redraw when it no longer resolves.
    /// </summary>
    readonly uint m_docSerialNumber;

    // Each request posts a cancel event to wake the command's loop.
    readonly Queue<FitRequest> m_posted = new Queue<FitRequest>();
    /// <summary>
    /// Requests that TakeRequest has moved over from m_posted; TakeReadyRequest reads only this
    /// queue, so requests posted after the last TakeRequest wait for the next one.
    /// </summary>
    readonly Queue<FitRequest> m_ready = new Queue<FitRequest>();
    /// <summary>
    /// The options last passed in by the command; UpdateControls shows them and RequestDegree
    /// compares against them, so an unchanged degree posts nothing.
    /// </summary>
    FitOptions m_options = new FitOptions();

    /// <summary>
    /// Degree steps by whole numbers; its maximum is set in the constructor and its minimum comes
    /// from the options.
    /// </summary>
    readonly NumericUpDownWithUnitParsing m_degree = NumericEdit(1d, 0);
    readonly CheckBox m_createBeziers = new CheckBox();
    readonly CheckBox m_meetCurve = new CheckBox();
    readonly DropDown m_mode = new DropDown();
    readonly CheckBox m_deleteInput = new CheckBox();
    readonly CheckBox m_showGrips = new CheckBox();
    readonly CheckBox m_editKnots = new CheckBox();
    readonly Button m_addKnots = new Button { Text = Localization.LocalizeString("Automatic", 3682) };
    readonly Button m_undo = new Button { Text = Localization.LocalizeString("Undo", 3684) };
    readonly CheckBox m_midpoints = new CheckBox();

    readonly CheckBox m_autoRange = new CheckBox();
    readonly TextBox m_good = new TextBox();
    readonly TextBox m_bad = new TextBox();
    readonly Label m_low = new Label();
    readonly Label m_medium = new Label();
    readonly Label m_high = new Label();
    /// <summary>
    /// Hair scale steps by 10 with four decimals, and the constructor keeps it at or above 0.0001.
    /// </summary>
    readonly NumericUpDownWithUnitParsing m_hairScale = NumericEdit(10d, 4);
    readonly CheckBox m_autoHairScale = new CheckBox { Text = Localization.LocalizeString("Automatic", 3685) };
    readonly CheckBox m_autoPointCount = new CheckBox { Text = Localization.LocalizeString("Automatic", 3699) };
    /// <summary>
    /// Point count steps by whole hundreds within the 100 to 100000 range set in the constructor.
    /// </summary>
    readonly NumericUpDownWithUnitParsing m_pointCount = NumericEdit(100d, 0);
    readonly CheckBox m_showHairs = new CheckBox();

    readonly Label m_evaluated = new Label();
    readonly Label m_mean = new Label();
    readonly Label m_median = new Label();
    readonly Label m_standardDeviation = new Label();
    readonly Label m_maximum = new Label();
    readonly Label m_minimum = new Label();
    readonly Label m_edge = new Label();

    /// <summary>
    /// True only while UpdateControls runs; every handler that applies or queues a change returns
    /// early while it is set.
    /// </summary>
    bool m_bUpdating;
    /// <summary>
    /// Set by Dispose so that OnClosing lets the close go through instead of turning it into a
    /// cancel.
    /// </summary>
    bool m_bCommandEnding;
    /// <summary>
    /// m_bShown records whether Show has been called once, m_bVisible the last ShowDeviation value,
    /// m_bClosed whether OnClosed has run.
    /// </summary>
    bool m_bShown;
    bool m_bVisible;
    bool m_bClosed;

    /// <summary>
    /// Set by Accept and never cleared here; once it is set, Request queues nothing more.
    /// </summary>
    public bool AcceptRequested
    {
      get;
      private set;
    }

    /// <summary>
    /// Set by Cancel and never cleared here; while it is set, both Take methods return false and
    /// hand back a default request.
    /// </summary>
    public bool CancelRequested
    {
      get;
      private set;
    }

    // After a cancel all pending requests are dropped; otherwise the posted
    // requests become ready and the oldest ready one is returned.
    public bool TakeRequest(out FitRequest request)
    {
      if (CancelRequested)
      {
        m_posted.Clear();
        m_ready.Clear();
        request = new FitRequest();
        return false;
      }
      // Moving the whole posted queue keeps arrival order: posted [Degree, Midpoints] with ready
      // empty becomes ready [Degree, Midpoints], and Degree is returned first.
      while (m_posted.Count > 0)
        m_ready.Enqueue(m_posted.Dequeue());
      return TakeReadyRequest(out request);
    }

    /// <summary>
    /// Lets the command work through a batch already made ready without picking up requests posted
    /// meanwhile; it returns false with a default request when the queue is empty or after a
    /// cancel.
    /// </summary>
    public bool TakeReadyRequest(out FitRequest request)
    {
      if (m_ready.Count == 0 || CancelRequested)
      {
        request = new FitRequest();
        return false;
      }
      request = m_ready.Dequeue();
      return true;
    }

    /// <summary>
    /// Controls are refreshed on every call, but visibility changes only when ShowDeviation differs
    /// from the last value. The first show calls Show with the document, and later calls just
    /// toggle Visible on the same window. m_bVisible starts false, so a first call with
    /// ShowDeviation false leaves the window unshown.
    /// </summary>
    public void ShowOptions(FitOptions options)
    {
      m_options = options;
      UpdateControls();
      if (options.ShowDeviation == m_bVisible)
        return;
      m_bVisible = options.ShowDeviation;
      if (!m_bVisible)
        Visible = false;
      else if (m_bShown)
        Visible = true;
      else
      {
        m_bShown = true;
        this.Show(RhinoDoc.FromRuntimeSerialNumber(m_docSerialNumber));
      }
    }

    /// <summary>
    /// MaximumDecimalPlaces is at least 4, so the degree edit (0 places shown) still accepts up to
    /// four typed decimals, and RequestDegree rounds them.
    /// </summary>
    static NumericUpDownWithUnitParsing NumericEdit(double increment, int decimalPlaces)
    {
      var edit = new NumericUpDownWithUnitParsing(true)
      {
        Increment = increment,
        DecimalPlaces = decimalPlaces,
        MaximumDecimalPlaces = Math.Max(decimalPlaces, 4),
      };
      edit.Width = RhinoLayout.FixedWidth();
      edit.WantReturn = true;
      edit.EscKeyDeletesValue = true;
      return edit;
    }

    /// <summary>
    /// All controls are created whatever the flags, but hasMeetCurve and hasMode decide whether
    /// those rows are added. Handlers are wired before the closing UpdateControls, whose writes are
    /// ignored through m_bUpdating. The analysis events are subscribed last and removed in
    /// OnClosed.
    /// </summary>
    internal DeviationForm(RhinoDoc doc, string title, DeviationAnalysis analysis, DeviationDisplay display, bool hasMode, bool hasMeetCurve)
    {
      m_analysis = analysis;
      m_display = display;
      m_docSerialNumber = doc.RuntimeSerialNumber;
      // The analysis becomes the data context that child controls inherit.
      DataContext = analysis;
      Title = title;
      AutoSize = true;
      Resizable = false;
      Maximizable = false;
      Minimizable = false;
      ShowInTaskbar = false;
      // Showing the panel does not take focus.
      ShowActivated = false;

      // The thresholds are applied when Return is pressed or the focus leaves;
      // Escape puts back the current values.
      foreach (var edit in new[] { m_good, m_bad })
      {
        edit.Width = RhinoLayout.FixedWidth();
        edit.KeyDown += (s, e) =>
        {
          if (e.Key == Keys.Enter)
          {
            e.Handled = true;
            CommitThresholds();
          }
          else if (e.Key == Keys.Escape)
          {
            e.Handled = true;
            UpdateControls();
          }
        };
        // Pressing Return and then leaving the box commits twice with the same text.
        edit.LostFocus += (s, e) => CommitThresholds();
      }

      // These display-only settings go through Change, which writes the analysis and redraws
      // without involving the command.
      m_autoRange.CheckedChanged += (s, e) => Change(() => m_analysis.AutoRange = m_autoRange.Checked ?? false);
      m_showHairs.CheckedChanged += (s, e) => Change(() => m_analysis.ShowHairs = m_showHairs.Checked ?? false);

      m_hairScale.MinValue = 0.0001;
      // Both typing and the stepper buttons commit the scale.
      m_hairScale.TextChangingDone += (s, e) => Change(() => m_analysis.HairScale = m_hairScale.Value);
      m_hairScale.SteppingDone += (s, e) => Change(() => m_analysis.HairScale = m_hairScale.Value);
      m_autoHairScale.CheckedChanged += (s, e) => Change(() => m_analysis.AutoHairScale = m_autoHairScale.Checked ?? false);

      m_pointCount.MinValue = 100d;
      m_pointCount.MaxValue = 100000d;
      // Point count settings go through ChangePointCount, which asks for a new measurement only
      // when the face point count actually moves.
      m_autoPointCount.CheckedChanged += (s, e) => ChangePointCount(() => m_analysis.AutoPointCount = m_autoPointCount.Checked ?? false);
      m_pointCount.TextChangingDone += (s, e) => ChangePointCount(() => m_analysis.PointCount = (int)Math.Round(m_pointCount.Value));
      m_pointCount.SteppingDone += (s, e) => ChangePointCount(() => m_analysis.PointCount = (int)Math.Round(m_pointCount.Value));

      m_degree.MaxValue = 31d;
      m_degree.TextChangingDone += (s, e) => RequestDegree();
      m_degree.SteppingDone += (s, e) => RequestDegree();

      m_mode.Items.Add(Localization.LocalizeString("Pull", 4090));
      m_mode.Items.Add(Localization.LocalizeString("Project", 4089));
      // Index 0 is Pull, so the request carries true for Pull and false for Project.
      m_mode.SelectedIndexChanged += (s, e) =>
        Request(new FitRequest(FitControl.PullFit, m_mode.SelectedIndex == 0, 0));

      // Each toggle posts its own control together with its new checked state.
      RequestOnToggle(m_createBeziers, FitControl.CreateBeziers);
      RequestOnToggle(m_meetCurve, FitControl.MeetCurve);
      RequestOnToggle(m_deleteInput, FitControl.DeleteInput);
      RequestOnToggle(m_showGrips, FitControl.ShowGrips);
      RequestOnToggle(m_editKnots, FitControl.EditKnots);
      RequestOnToggle(m_midpoints, FitControl.Midpoints);
      // Button requests carry no state, only false and 0.
      m_addKnots.Click += (s, e) => Request(new FitRequest(FitControl.AddKnots, false, 0));
      m_undo.Click += (s, e) => Request(new FitRequest(FitControl.Undo, false, 0));

      // A TableRow ending in null gets a scaling empty cell, which keeps the degree edit at its
      // fixed width.
      var fit = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(),
        Rows =
        {
          new TableRow(new Label { Text = Localization.LocalizeString("Degree", 3712) },
            new TableLayout { Rows = { new TableRow(m_degree, null) } }),
          new TableRow(new Label { Text = Localization.LocalizeString("Create Beziers", 3716) }, m_createBeziers),
        },
      };
      if (hasMeetCurve)
        fit.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Meet curve", 3849) }, m_meetCurve));
      if (hasMode)
        fit.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Mode", 3905) },
          new TableLayout { Rows = { new TableRow(m_mode, null) } }));
      fit.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Delete input", 4020) }, m_deleteInput));
      fit.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Show grips", 4021) }, m_showGrips));
      fit.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Edit knots", 4022) }, m_editKnots));
      fit.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Midpoints", 4023) }, m_midpoints));
      // The empty first cell places the buttons under the controls column.
      fit.Rows.Add(new TableRow("",
        new TableLayout
        {
          Spacing = new Size(6, 0),
          Rows = { new TableRow(m_addKnots, m_undo, null) },
        }));

      var deviation = new TableLayout { Spacing = RhinoLayout.Spacing() };
      // Four columns: name, swatch, relation and value; rows without a swatch fill the middle two
      // with empty strings so the value stays in the fourth column.
      deviation.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Auto range", 4024) }, "", "", m_autoRange));
      deviation.Rows.Add(LegendRow("BadColor", Localization.LocalizeString("Bad", 2947), "≥", m_bad));
      deviation.Rows.Add(LegendRow("HighColor", Localization.LocalizeString("High", 2948), "≥", m_high));
      deviation.Rows.Add(LegendRow("MediumColor", Localization.LocalizeString("Medium", 2949), "≥", m_medium));
      // The Low row shows the Good threshold with ">", because UpdateControls writes
      // m_analysis.Good into m_low.
      deviation.Rows.Add(LegendRow("LowColor", Localization.LocalizeString("Low", 2950), ">", m_low));
      deviation.Rows.Add(LegendRow("GoodColor", Localization.LocalizeString("Good", 2951), "≤", m_good));
      deviation.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Hair scale", 2953) }, "", "",
        new TableLayout
        {
          Spacing = new Size(6, 0),
          Rows = { new TableRow(m_hairScale, m_autoHairScale, null) },
        }));
      deviation.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Point count", 4025) }, "", "",
        new TableLayout
        {
          Spacing = new Size(6, 0),
          Rows = { new TableRow(m_pointCount, m_autoPointCount, null) },
        }));
      deviation.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Show hairs", 2965) }, "", "", m_showHairs));

      var results = new TableLayout { Spacing = new Size(20, 4) };
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Evaluated points", 2959) }, m_evaluated));
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Average distance", 2960) }, m_mean));
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Median distance", 2961) }, m_median));
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Standard deviation", 2962) }, m_standardDeviation));
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Maximum distance", 2963) }, m_maximum));
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Minimum distance", 2964) }, m_minimum));
      results.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Edge deviation", 4026) }, m_edge));

      var copy = new Button { Text = Localization.LocalizeString("Copy", 4027) };
      copy.Click += (s, e) => OnCopy();
      var ok = new Button { Text = Localization.LocalizeString("O&K", 179) };
      ok.Click += (s, e) => Accept();
      var cancel = new Button { Text = Localization.LocalizeString("C&ancel", 180) };
      cancel.Click += (s, e) => Cancel();
      var buttons = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Spacing = 5,
        Items = { copy, null },
      };
      // Button order follows the platform: Cancel before OK on macOS, OK before Cancel elsewhere.
      if (HostUtils.RunningOnOSX)
      {
        buttons.Items.Add(cancel);
        buttons.Items.Add(ok);
      }
      else
      {
        buttons.Items.Add(ok);
        buttons.Items.Add(cancel);
      }

      Content = new StackLayout
      {
        Padding = RhinoLayout.Padding(),
        Spacing = 8,
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items =
        {
          Section(Localization.LocalizeString("Fit", 4028), fit),
          Section(Localization.LocalizeString("Deviation", 4029), deviation),
          Section(Localization.LocalizeString("Results", 2957), results),
          buttons,
        },
      };

      // Fills the controls before the analysis events are subscribed.
      UpdateControls();
      analysis.Changed += OnAnalysisChanged;
      analysis.PropertyChanged += OnAnalysisPropertyChanged;
      this.UseRhinoStyle();
    }

    /// <summary>
    /// Only colour properties trigger a redraw here; the suffix test matches names such as BadColor
    /// used by the legend rows. Other changes arrive through Changed.
    /// </summary>
    void OnAnalysisPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      if (e.PropertyName != null && e.PropertyName.EndsWith("Color", StringComparison.Ordinal))
        RhinoDoc.FromRuntimeSerialNumber(m_docSerialNumber)?.Views.Redraw();
    }

    static Control Section(string title, Control content)
    {
      var header = new ExpanderHeader { ContentPanel = { Content = content }, Expanded = true, Collapsible = true };
      header.SetHeaderContent(title);
      return header;
    }

    static TableRow LegendRow(string colorProperty, string name, string relation, Control value)
    {
      // The swatch takes its colour from the analysis, so a changed colour shows up
      // in the panel and not only on the geometry.
      var color = new Rhino.UI.Internal.TabPanels.Controls.ColorDrawable(colorProperty, 30, 20) { FullWidth = true };
      // The swatch cell is the scaling one, so it takes up any extra row width.
      return new TableRow(new Label { Text = name }, new TableCell(color, true), new Label { Text = relation }, value);
    }

    /// <summary>
    /// NaN shows as "-"; other values keep six significant digits, so 0.00123456789 shows as
    /// 0.00123457.
    /// </summary>
    static string Format(double value)
    {
      return double.IsNaN(value) ? "-" : value.ToString("G6", CultureInfo.CurrentCulture);
    }

    /// <summary>
    /// Writes every control from m_options and the analysis. m_bUpdating stays set throughout, and
    /// the finally block clears it even if a write throws.
    /// </summary>
    void UpdateControls()
    {
      m_bUpdating = true;
      try
      {
        var options = m_options;
        m_degree.MinValue = options.MinimumDegree;
        // The value is written only when it differs, so no change event is raised for an equal
        // value. A null degree disables the edit and leaves its value as it was.
        if (options.Degree.HasValue && m_degree.Value != options.Degree.Value)
          m_degree.Value = options.Degree.Value;
        m_degree.Enabled = options.Degree.HasValue;
        ShowToggle(m_createBeziers, options.CreateBeziers);
        ShowToggle(m_meetCurve, options.MeetCurve);
        // Null and false both select Project, and null also disables the list.
        m_mode.SelectedIndex = options.PullFit == true ? 0 : 1;
        m_mode.Enabled = options.PullFit.HasValue;
        ShowToggle(m_deleteInput, options.DeleteInput);
        ShowToggle(m_showGrips, options.ShowGrips);
        ShowToggle(m_editKnots, options.EditKnots);
        ShowToggle(m_midpoints, options.Midpoints);
        // Add knots needs EditKnots to be true; Undo also needs CanUndo.
        m_addKnots.Enabled = options.EditKnots == true;
        m_undo.Enabled = options.EditKnots == true && options.CanUndo;

        m_autoRange.Checked = m_analysis.AutoRange;
        m_good.Text = Format(m_analysis.Good);
        m_bad.Text = Format(m_analysis.Bad);
        // With auto range on, the thresholds cannot be typed, and CommitThresholds also returns at
        // once.
        m_good.Enabled = m_bad.Enabled = !m_analysis.AutoRange;
        m_low.Text = Format(m_analysis.Good);
        m_medium.Text = Format(m_analysis.Medium);
        m_high.Text = Format(m_analysis.High);
        // Shows the effective scale, which may differ from the stored scale while automatic
        // scaling is on.
        if (m_hairScale.Value != m_analysis.EffectiveHairScale)
          m_hairScale.Value = m_analysis.EffectiveHairScale;
        m_autoHairScale.Checked = m_analysis.AutoHairScale;
        m_showHairs.Checked = m_analysis.ShowHairs;
        // All hair controls follow whether the display draws hairs.
        m_showHairs.Enabled = m_autoHairScale.Enabled = m_display.DrawsHairs;
        m_hairScale.Enabled = m_display.DrawsHairs && !m_analysis.AutoHairScale;

        m_autoPointCount.Checked = m_analysis.AutoPointCount;
        if (m_pointCount.Value != m_analysis.FacePointCount)
          m_pointCount.Value = m_analysis.FacePointCount;
        m_pointCount.Enabled = !m_analysis.AutoPointCount;

        m_evaluated.Text = m_analysis.EvaluatedPoints.ToString(CultureInfo.CurrentCulture);
        m_mean.Text = Format(m_analysis.MeanDeviation);
        m_median.Text = Format(m_analysis.MedianDeviation);
        m_standardDeviation.Text = Format(m_analysis.StandardDeviation);
        m_maximum.Text = Format(m_analysis.SurfaceDeviation);
        m_minimum.Text = Format(m_analysis.MinimumDeviation);
        m_edge.Text = Format(m_analysis.EdgeDeviation);
      }
      finally
      {
        m_bUpdating = false;
      }
    }

    /// <summary>
    /// Any change to the analysis refreshes the whole panel.
    /// </summary>
    void OnAnalysisChanged(object sender, EventArgs e)
    {
      UpdateControls();
    }

    // A change made by the user is applied and the viewports redrawn here, so the
    // colouring and the hairs follow the control being moved; a change that needs
    // to rebuild geometry goes to the command instead.
    void Change(Action change)
    {
      if (m_bUpdating)
        return;
      change();
      RhinoDoc.FromRuntimeSerialNumber(m_docSerialNumber)?.Views.Redraw();
    }

    // A changed point count asks the command to measure again.
    void ChangePointCount(Action change)
    {
      if (m_bUpdating)
        return;
      int before = m_analysis.FacePointCount;
      change();
      if (before != m_analysis.FacePointCount)
        Request(new FitRequest(FitControl.Measure, false, 0));
    }

    /// <summary>
    /// A null value marks an option that does not apply: the box is shown unchecked and disabled.
    /// </summary>
    static void ShowToggle(CheckBox box, bool? value)
    {
      box.Checked = value ?? false;
      box.Enabled = value.HasValue;
    }

    void RequestOnToggle(CheckBox box, FitControl control)
    {
      box.CheckedChanged += (s, e) => Request(new FitRequest(control, box.Checked ?? false, 0));
    }

    void RequestDegree()
    {
      // The edit value is rounded, so 3.6 becomes degree 4.
      int degree = (int)Math.Round(m_degree.Value);
      // Nothing is posted when the options have no degree or the rounded value equals the current
      // degree.
      if (m_options.Degree.HasValue && degree != m_options.Degree.Value)
        Request(new FitRequest(FitControl.Degree, false, degree));
    }

    // Queues the request and posts a cancel event to wake the command's loop.
    void Request(FitRequest request)
    {
      // Edits are dropped while controls are being filled, or once the panel has been accepted or
      // cancelled.
      if (m_bUpdating || AcceptRequested || CancelRequested)
        return;
      m_posted.Enqueue(request);
      RhinoApp.PostCancelEvent(m_docSerialNumber);
    }

    // Applies Good and Bad together as one pair. An entry that is not a number or
    // that the analysis rejects is put back from the analysis's current values.
    void CommitThresholds()
    {
      if (m_bUpdating || m_analysis.AutoRange)
        return;
      // Parses with the current culture, the same one Format writes with, so a displayed value
      // reads back unchanged.
      bool goodNumber = double.TryParse(m_good.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out double good);
      bool badNumber = double.TryParse(m_bad.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out double bad);
      // The version is compared after the attempt so the viewports are redrawn only when the
      // analysis actually changed.
      int before = m_analysis.Version;
      // Short-circuiting means SetThresholds runs only when both entries parse.
      if (!goodNumber || !badNumber || !m_analysis.SetThresholds(good, bad))
        UpdateControls();
      if (before != m_analysis.Version)
        RhinoDoc.FromRuntimeSerialNumber(m_docSerialNumber)?.Views.Redraw();
    }

    void OnCopy()
    {
      var clipboard = new Clipboard();
      // Copies the text from FormatResults and echoes a note to the command line.
      clipboard.Text = m_analysis.FormatResults();
      RhinoApp.WriteLine(Localization.LocalizeString("Deviation statistics copied to clipboard.", 4030));
    }

    /// <summary>
    /// Posts an Enter event; pending requests are left in their queues, but Request accepts no
    /// more.
    /// </summary>
    void Accept()
    {
      AcceptRequested = true;
      RhinoApp.PostEnterEvent(m_docSerialNumber, false);
    }

    /// <summary>
    /// The next TakeRequest clears both queues, and TakeReadyRequest refuses to return anything.
    /// </summary>
    void Cancel()
    {
      CancelRequested = true;
      RhinoApp.PostCancelEvent(m_docSerialNumber);
    }

    /// <summary>
    /// Return and Escape anywhere on the panel map to accept and cancel.
    /// </summary>
    protected override void OnKeyDown(KeyEventArgs e)
    {
      if (e.Key == Keys.Enter)
      {
        e.Handled = true;
        Accept();
      }
      else if (e.Key == Keys.Escape)
      {
        e.Handled = true;
        Cancel();
      }
      base.OnKeyDown(e);
    }

    /// <summary>
    /// Closing the window by the user becomes a cancel, and the window stays open until the command
    /// disposes it.
    /// </summary>
    protected override void OnClosing(CancelEventArgs e)
    {
      if (!m_bCommandEnding)
      {
        e.Cancel = true;
        Cancel();
      }
      base.OnClosing(e);
    }

    /// <summary>
    /// Unsubscribing stops the analysis from calling into a closed form.
    /// </summary>
    protected override void OnClosed(EventArgs e)
    {
      m_bClosed = true;
      m_analysis.Changed -= OnAnalysisChanged;
      m_analysis.PropertyChanged -= OnAnalysisPropertyChanged;
      base.OnClosed(e);
    }

    protected override void OnLoadComplete(EventArgs e)
    {
      base.OnLoadComplete(e);
      // Runs after the base load so the finished layout can be localized and its stored state
      // restored.
      this.LocalizeAndRestore(typeof(DeviationForm));
    }

    /// <summary>
    /// Sets m_bCommandEnding before Close so OnClosing lets the close through, and m_bClosed
    /// prevents closing a window already closed. A second Dispose finds the flag set and goes
    /// straight to the base.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing && !m_bCommandEnding)
      {
        m_bCommandEnding = true;
        if (!m_bClosed)
          Close();
      }
      base.Dispose(disposing);
    }
  }
}
