/*
 * Shows a Rhino command dialog that edits point-cloud analysis settings through a view model set
 * as its DataContext, with every control bound two-way to one of its properties. The view model's
 * PropertyChanged events drive repainting of the ramp preview strip and the histogram, and switch
 * the OK button on or off. The nested histogram maps the data domain across its width and lets the
 * user drag the minimum and maximum handles. For clouds above one million points it sets
 * RangeDragActive during a drag and calls CommitRange on mouse-up; the event subscription is
 * removed when the dialog closes.
 */
using System;
using System.Linq;
using System.ComponentModel;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI.Controls;

namespace Commands.Commands.PointCloudAnalysis
{
  public class PointCloudAnalysisDialog : Rhino.UI.Forms.CommandDialog
  {
    /// <summary>
    /// Shared with HistogramView, which reads and writes the same range properties, so both views
    /// stay in step through PropertyChanged.
    /// </summary>
    private readonly PointCloudAnalysisViewModel m_viewModel;
    /// <summary>
    /// Created in CreateUI, so it is null until Content is built; the change handler uses
    /// null-conditional calls for that window.
    /// </summary>
    private Eto.Forms.Drawable m_preview;
    private HistogramView m_histogram;

    public PointCloudAnalysisDialog(PointCloudAnalysisModel model)
    {
      // The content controls inherit this DataContext, and every BindDataContext binding in
      // CreateUI reads from it.
      m_viewModel = new PointCloudAnalysisViewModel(model);
      base.DataContext = m_viewModel;
      m_viewModel.PropertyChanged += OnViewModelPropertyChanged;

      Title = "Point Cloud Analysis";
      Resizable = false;
      MinimumSize = new Eto.Drawing.Size(280, 0);
      Buttons = ShowButtons.OK | ShowButtons.Cancel;
      SavePosition = true;
      // Closing unsubscribes the change handler, so the view model stops calling into this dialog
      // after it closes.
      Closed += OnClosed;
      Content = CreateUI();
    }

    private void OnClosed(object sender, EventArgs e)
    {
      m_viewModel.PropertyChanged -= OnViewModelPropertyChanged;
    }

    /// <summary>
    /// DefaultButton may not be available during construction, so the initial OK state is set once
    /// loading has finished.
    /// </summary>
    protected override void OnLoadComplete(EventArgs e)
    {
      base.OnLoadComplete(e);
      UpdateApplyEnabled();
    }

    /// <summary>
    /// OK is enabled only when clicking it would change the cloud. For example, with
    /// RemoveHiddenOnApply checked but HideOutOfRange unchecked and SetPointColors off, the button
    /// is disabled because nothing is hidden to remove.
    /// </summary>
    private void UpdateApplyEnabled()
    {
      if (DefaultButton != null)
        DefaultButton.Enabled = m_viewModel.SetPointColors || (m_viewModel.RemoveHiddenOnApply && m_viewModel.HideOutOfRange);
    }

    private Control CreateUI()
    {
      // Color ramp.
      var rampDropDown = new DropDown();
      // The dropdown order follows RampNames, so SelectedRampIndex indexes into that same
      // sequence.
      foreach (var name in m_viewModel.RampNames)
        rampDropDown.Items.Add(name);
      rampDropDown.SelectedIndexBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.SelectedRampIndex, DualBindingMode.TwoWay);
      rampDropDown.ToolTip = "Color scale used to map point values. Relative scales stretch to the display range; absolute scales (Intensity, Dip, Dip direction, HSV) map a fixed value domain.";

      m_preview = new Eto.Forms.Drawable { Height = 20 };
      m_preview.Paint += OnPaintPreview;
      m_preview.ToolTip = "Preview of the selected color scale, from low (left) to high (right).";

      m_histogram = new HistogramView(m_viewModel);
      m_histogram.ToolTip = "Distribution of point values. Drag the two handles to set the display range; points outside it are clamped to the end colors (or hidden).";

      // Range.
      var minStepper = new Eto.Forms.NumericStepper { DecimalPlaces = 3, MaximumDecimalPlaces = 6, Width = 90 };
      minStepper.ValueBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.Minimum, DualBindingMode.TwoWay);
      minStepper.ToolTip = "Low end of the display range (the value mapped to the start of the color scale).";
      var maxStepper = new Eto.Forms.NumericStepper { DecimalPlaces = 3, MaximumDecimalPlaces = 6, Width = 90 };
      maxStepper.ValueBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.Maximum, DualBindingMode.TwoWay);
      maxStepper.ToolTip = "High end of the display range (the value mapped to the end of the color scale).";

      var recomputeButton = new Eto.Forms.Button { Text = "Recompute from clouds" };
      recomputeButton.Click += (s, e) => m_viewModel.RecomputeRange();
      recomputeButton.ToolTip = "Reset the display range to the actual minimum and maximum values found in the selected clouds.";

      // Ramp settings.
      var stepsStepper = new Eto.Forms.NumericStepper { MinValue = 0, MaxValue = 256, DecimalPlaces = 0, Width = 90 };
      stepsStepper.ValueBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.Steps, DualBindingMode.TwoWay);
      stepsStepper.ToolTip = "Number of discrete color bands. 0 gives a smooth, continuous gradient.";

      var shiftStepper = new Eto.Forms.NumericStepper { DecimalPlaces = 3, MaximumDecimalPlaces = 6, Width = 90 };
      shiftStepper.ValueBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.Shift, DualBindingMode.TwoWay);
      shiftStepper.ToolTip = "Offsets the fixed domain of an absolute color scale. Has no effect on relative scales.";

      var sizeStepper = new Eto.Forms.NumericStepper { MinValue = 1, MaxValue = 20, DecimalPlaces = 0, Width = 90 };
      sizeStepper.ValueBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.PointSize, DualBindingMode.TwoWay);
      sizeStepper.ToolTip = "Size of the drawn points, in pixels.";

      // Options.
      var invertCheck = new Eto.Forms.CheckBox { Text = "Invert ramp" };
      invertCheck.CheckedBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.Invert, DualBindingMode.TwoWay);
      invertCheck.ToolTip = "Reverse the color scale so low values get the high-end color and vice versa.";

      var hideOutOfRangeCheck = new Eto.Forms.CheckBox { Text = "Hide points outside range" };
      hideOutOfRangeCheck.CheckedBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.HideOutOfRange, DualBindingMode.TwoWay);
      hideOutOfRangeCheck.ToolTip = "Hide points whose value falls outside the display range instead of clamping them to the end colors.";

      var setColorsCheck = new Eto.Forms.CheckBox { Text = "Set point colors" };
      setColorsCheck.CheckedBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.SetPointColors, DualBindingMode.TwoWay);
      setColorsCheck.ToolTip = "When you click OK, bake the analysis colors into the cloud as real per-vertex colors.";

      var removeHiddenCheck = new Eto.Forms.CheckBox { Text = "Remove hidden points" };
      removeHiddenCheck.CheckedBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.RemoveHiddenOnApply, DualBindingMode.TwoWay);
      // Enabled is bound one-way to HideOutOfRange, which matches UpdateApplyEnabled counting
      // removal only while points are being hidden.
      removeHiddenCheck.BindDataContext(c => c.Enabled, (PointCloudAnalysisViewModel m) => m.HideOutOfRange);
      removeHiddenCheck.ToolTip = "When you click OK, permanently delete the hidden (out-of-range) points from the source cloud.";

      var legendCheck = new Eto.Forms.CheckBox { Text = "Show legend" };
      legendCheck.CheckedBinding.BindDataContext<PointCloudAnalysisViewModel>(m => m.ShowLegend, DualBindingMode.TwoWay);
      legendCheck.ToolTip = "Show the color-bar legend with value labels in the corner of each viewport.";

      // Layout.
      var table = new RhinoDialogTableLayout(false);

      table.Rows.Add(new TableRow(new TableCell(new Eto.Forms.Label { Text = "Color ramp" })));
      table.Rows.Add(new TableRow(rampDropDown));
      table.Rows.Add(new TableRow(m_preview));

      table.Rows.Add(new TableRow(new TableCell(new Eto.Forms.Label { Text = "Display range (drag handles)" })));
      table.Rows.Add(new TableRow(m_histogram));

      table.Rows.Add(new TableRow(new TableCell(TableLayout.Horizontal(5,
        new Eto.Forms.Label { Text = "Min", VerticalAlignment = VerticalAlignment.Center }, minStepper,
        new Eto.Forms.Label { Text = "Max", VerticalAlignment = VerticalAlignment.Center }, maxStepper))));
      table.Rows.Add(new TableRow(recomputeButton));

      table.Rows.Add(new TableRow(hideOutOfRangeCheck));

      table.Rows.Add(new TableRow(new TableCell(TableLayout.Horizontal(5,
        new Eto.Forms.Label { Text = "Steps (0 = smooth)", VerticalAlignment = VerticalAlignment.Center }, stepsStepper))));

      table.Rows.Add(new TableRow(new TableCell(TableLayout.Horizontal(5,
        new Eto.Forms.Label { Text = "Shift (absolute scales)", VerticalAlignment = VerticalAlignment.Center }, shiftStepper))));
      table.Rows.Add(new TableRow(new TableCell(TableLayout.Horizontal(5,
        new Eto.Forms.Label { Text = "Point size", VerticalAlignment = VerticalAlignment.Center }, sizeStepper))));

      table.Rows.Add(new TableRow(invertCheck));
      table.Rows.Add(new TableRow(legendCheck));
      // This empty row takes any spare height, placing the two apply-on-OK checkboxes below the
      // display settings.
      table.Rows.Add(new TableRow { ScaleHeight = true });

      table.Rows.Add(new TableRow(removeHiddenCheck));
      table.Rows.Add(new TableRow(setColorsCheck));

      return table;
    }

    /// <summary>
    /// Only the preview depends on ramp, inversion and steps, while the histogram depends on those
    /// and on range, shift and bins, since its bar colors come from ColorForValue. HideOutOfRange
    /// affects both the histogram and the OK rule.
    /// </summary>
    private void OnViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      switch (e.PropertyName)
      {
        case nameof(PointCloudAnalysisViewModel.SelectedRampIndex):
        case nameof(PointCloudAnalysisViewModel.Invert):
        case nameof(PointCloudAnalysisViewModel.Steps):
          m_preview?.Invalidate();
          m_histogram?.Invalidate();
          break;
        case nameof(PointCloudAnalysisViewModel.Shift):
        case nameof(PointCloudAnalysisViewModel.Minimum):
        case nameof(PointCloudAnalysisViewModel.Maximum):
        case nameof(PointCloudAnalysisViewModel.HistogramBins):
          m_histogram?.Invalidate();
          break;
        case nameof(PointCloudAnalysisViewModel.HideOutOfRange):
          m_histogram?.Invalidate();
          UpdateApplyEnabled();
          break;
        case nameof(PointCloudAnalysisViewModel.SetPointColors):
        case nameof(PointCloudAnalysisViewModel.RemoveHiddenOnApply):
          UpdateApplyEnabled();
          break;
      }
    }

    /// <summary>
    /// Samples the ramp once per pixel column and draws a vertical line for each, so the strip
    /// shows exactly what ColorAt returns, including stepped bands.
    /// </summary>
    private void OnPaintPreview(object sender, PaintEventArgs e)
    {
      var model = m_viewModel.Model;
      int width = (int)e.ClipRectangle.Width;
      int height = (int)e.ClipRectangle.Height;
      // Falls back to the control width when the clip rectangle reports no width.
      if (width <= 0)
        width = m_preview.Width;

      for (int x = 0; x < width; x++)
      {
        // Maps the first column to 0 and the last column to 1. For example, with width 201, x =
        // 100 gives t = 0.5. A 1-pixel strip uses t = 0, which avoids dividing by zero.
        double t = width > 1 ? (double)x / (width - 1) : 0.0;
        var c = PointValueColorRamp.ColorAt(model.Ramp, t, model.Invert, model.Steps);
        e.Graphics.DrawLine(Eto.Drawing.Color.FromArgb(c.R, c.G, c.B), x, 0, x, height);
      }
    }

    /// <summary>
    /// Draggable two-handle histogram for the display range. Data domain maps across the full width;
    /// bars show point distribution, faded regions show what would be hidden/clamped. One-million-point
    /// guard: when loaded points exceed 1M the heavy dialog pipeline updates are deferred until mouse-up
    /// so dragging stays responsive.
    /// </summary>
    private class HistogramView : Eto.Forms.Drawable
    {
      private readonly PointCloudAnalysisViewModel m_vm;
      /// <summary>
      /// Encodes which handle is being dragged; OnMouseDown sets it, OnMouseMove reads it, and
      /// OnMouseUp clears it.
      /// </summary>
      private int m_drag; // 0 none, 1 min, 2 max
      /// <summary>
      /// Records whether this drag set RangeDragActive, so that mouse-up knows whether to clear it
      /// and commit.
      /// </summary>
      private bool m_deferred;
      /// <summary>Hit-test / handle width in device pixels.</summary>
      private const float HandleGrab = 6f;
      /// <summary>Above this many points, dragging defers the full update.</summary>
      private const long DeferThreshold = 1000000;

      public HistogramView(PointCloudAnalysisViewModel vm)
      {
        m_vm = vm;
        Height = 110;
      }

      /// <summary>
      /// A zero or negative span means there is no usable domain, and every mapping and drag path
      /// bails out on it.
      /// </summary>
      private double DataSpan => m_vm.DataMax - m_vm.DataMin;

      /// <summary>
      /// Linear map from value to pixel, clamped to the edges. For example, with DataMin 0, DataMax
      /// 10 and w = 200, the value 2.5 maps to 50, and 12 maps to 200.
      /// </summary>
      private float ValueToX(double v, float w)
      {
        if (DataSpan <= 0.0)
          return 0f;
        return (float)(Rhino.RhinoMath.Clamp((v - m_vm.DataMin) / DataSpan, 0.0, 1.0) * w);
      }

      /// <summary>
      /// Inverse of ValueToX, clamped to the domain. With the same numbers, x = 50 gives t = 0.25
      /// and the value 2.5.
      /// </summary>
      private double XToValue(float x, float w)
      {
        if (w <= 0f)
          return m_vm.DataMin;
        double t = Rhino.RhinoMath.Clamp((double)(x / w), 0.0, 1.0);
        return m_vm.DataMin + t * DataSpan;
      }

      protected override void OnPaint(PaintEventArgs e)
      {
        var g = e.Graphics;
        // Prefers the control's client size and uses the clip rectangle only when the client size
        // is not yet known.
        float w = ClientSize.Width > 0 ? ClientSize.Width : (float)e.ClipRectangle.Width;
        float h = ClientSize.Height > 0 ? ClientSize.Height : (float)e.ClipRectangle.Height;
        if (w <= 1f || h <= 1f)
          return;

        var frameColor = Eto.Drawing.SystemColors.ControlText;
        var handleColor = Rhino.Runtime.HostUtils.RunningInDarkMode ? Eto.Drawing.Colors.White : Eto.Drawing.Colors.Black;

        var bins = m_vm.HistogramBins;
        // Baseline.
        g.DrawLine(frameColor, 0, h - 1, w, h - 1);

        // The baseline is drawn even when there is nothing else to draw, so an empty or degenerate
        // histogram still shows a frame.
        if (bins == null || bins.Length == 0 || m_vm.HistogramPeak <= 0 || DataSpan <= 0.0)
          return;

        double vmin = m_vm.Minimum;
        double vmax = m_vm.Maximum;

        // Bars.
        float barHeightMax = h - 2f;
        for (int i = 0; i < bins.Length; i++)
        {
          if (bins[i] <= 0)
            continue;
          // Bin i covers the fraction i/n to (i+1)/n of the width, and the fill is at least 1
          // pixel wide so narrow bins stay visible.
          float x0 = (float)i / bins.Length * w;
          float x1 = (float)(i + 1) / bins.Length * w;
          // Heights are scaled to HistogramPeak, so the fullest bin reaches h - 2 and the others
          // are proportional.
          float barH = (float)bins[i] / m_vm.HistogramPeak * barHeightMax;

          // Bin center value.
          double center = m_vm.DataMin + ((i + 0.5) / bins.Length) * DataSpan;
          // The bin's center decides the whole bar, so a bin that straddles a handle is colored
          // entirely or grayed entirely.
          bool inRange = center >= vmin && center <= vmax;
          Eto.Drawing.Color fill;
          if (inRange)
          {
            var c = m_vm.Model.ColorForValue(center);
            fill = Eto.Drawing.Color.FromArgb(c.R, c.G, c.B, 255);
          }
          else
          {
            fill = Eto.Drawing.Color.FromArgb(128, 128, 128, 255);
          }
          g.FillRectangle(fill, x0, h - 1f - barH, Math.Max(1f, x1 - x0), barH);
        }

        // Faded out-of-range regions.
        float minX = ValueToX(vmin, w);
        float maxX = ValueToX(vmax, w);
        var fadeColor = Eto.Drawing.Color.FromArgb(110, 110, 110, 90);
        // The translucent fade is painted after the bars, so they show through; each side is
        // skipped when its handle sits at the edge.
        if (minX > 0f)
          g.FillRectangle(fadeColor, 0, 0, minX, h);
        if (maxX < w)
          g.FillRectangle(fadeColor, maxX, 0, w - maxX, h);

        // Range handles (contrasting lines + a small grab tag at the top).
        g.DrawLine(handleColor, minX, 0, minX, h);
        g.DrawLine(handleColor, maxX, 0, maxX, h);
        // The grab tags are 6 px wide and centered on each handle line, matching the HandleGrab
        // tolerance.
        g.FillRectangle(handleColor, minX - 3f, 0, 6f, 9f);
        g.FillRectangle(handleColor, maxX - 3f, 0, 6f, 9f);
      }

      protected override void OnMouseDown(MouseEventArgs e)
      {
        base.OnMouseDown(e);
        // With no usable domain there are no handle positions to hit, so no drag can start.
        if (DataSpan <= 0.0)
          return;
        float w = ClientSize.Width;
        float x = e.Location.X;
        float minX = ValueToX(m_vm.Minimum, w);
        float maxX = ValueToX(m_vm.Maximum, w);
        // Grab whichever handle is nearer, within grab tolerance.
        if (Math.Abs(x - minX) <= HandleGrab && Math.Abs(x - minX) <= Math.Abs(x - maxX))
          m_drag = 1;
        else if (Math.Abs(x - maxX) <= HandleGrab)
          m_drag = 2;
        else
          m_drag = 0;

        if (m_drag != 0)
        {
          // RangeDragActive is set true only for clouds above DeferThreshold; for smaller clouds
          // it is explicitly set false.
          m_deferred = m_vm.TotalPointsInMode > DeferThreshold;
          m_vm.RangeDragActive = m_deferred;
        }
      }

      protected override void OnMouseMove(MouseEventArgs e)
      {
        base.OnMouseMove(e);
        if (m_drag == 0)
          return;
        float w = ClientSize.Width;
        double v = XToValue(e.Location.X, w);
        // Keep a sane positive width so the ramp remains visible while dragging.
        double eps = DataSpan * 1e-4;
        if (m_drag == 1)
          m_vm.Minimum = Math.Min(v, m_vm.Maximum - eps);
        else
          m_vm.Maximum = Math.Max(v, m_vm.Minimum + eps);
      }

      protected override void OnMouseUp(MouseEventArgs e)
      {
        base.OnMouseUp(e);
        if (m_drag != 0)
        {
          // CommitRange runs only after a deferred drag; once RangeDragActive is cleared, the
          // range edited during the drag is committed in one step.
          if (m_deferred)
          {
            m_vm.RangeDragActive = false;
            m_vm.CommitRange();
          }
          // Reset both flags, so the next mouse-down starts from no drag and no deferral.
          m_drag = 0;
          m_deferred = false;
        }
      }
    }
  }
}
