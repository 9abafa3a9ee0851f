/*
 * Exposes the analysis model to the dialog as bindable properties, and builds a sampled histogram
 * of point values over the model's point clouds. Each setter passes its value to the model, which
 * recolours or redraws, and then raises a property-changed notification. The constructor runs
 * RecomputeRange, which scans the clouds and, when any values exist, replaces the model's value
 * range with the data extent. While a slider drag is active, range edits skip recolouring, and
 * CommitRange does it afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.PointCloudAnalysis
{
  /// <summary>
  /// Dialog-level view model over a <see cref="PointCloudAnalysisModel"/>:
  /// it adds the point value domain and its histogram, both of which require
  /// scanning the point clouds.
  /// </summary>
  internal class PointCloudAnalysisViewModel : ViewModel
  {
    /// <summary>
    /// Sampling target rather than a hard cap: the stride is total / budget rounded down, so the
    /// sample count can approach twice this. For example, 399,999 points give stride 1 and every
    /// point is sampled.
    /// </summary>
    const int HistogramSampleBudget = 200_000;

    public PointCloudAnalysisViewModel(PointCloudAnalysisModel model)
    {
      Model = model;
      // Any range the model already held is overwritten with the scanned data extent whenever
      // value data is found.
      RecomputeRange();
    }

    public PointCloudAnalysisModel Model { get; }

    // Ramp

    public IEnumerable<string> RampNames =>
      Enum.GetValues(typeof(PointValueColorRampType)).Cast<PointValueColorRampType>()
        .Select(PointValueColorRamp.DisplayName);

    public int SelectedRampIndex
    {
      get => (int)Model.Ramp;
      // Casting the index straight to the enum assumes its values run consecutively from zero, so
      // an index matches its position in RampNames.
      set { if ((int)Model.Ramp != value) { Model.Ramp = (PointValueColorRampType)value; RaisePropertyChanged(nameof(SelectedRampIndex)); } }
    }

    /// <summary>
    /// True while the user is dragging a range slider. The range recolours every point in
    /// the loaded clouds, so dragging only redraws the lightweight overlay and defers the
    /// recolour and the viewport redraw until the drag is committed.
    /// </summary>
    public bool RangeDragActive { get; set; }

    public double Minimum
    {
      get => Model.ValueRange.T0;
      set
      {
        // double.Epsilon is the smallest positive double, so this skips only values that are
        // exactly equal.
        if (Math.Abs(Model.ValueRange.T0 - value) > double.Epsilon)
        {
          // With recolor false the model stores the range without clearing its cache or redrawing,
          // and CommitRange must follow to recolour.
          Model.SetValueRange(new Interval(value, Model.ValueRange.T1), recolor: !RangeDragActive);
          RaisePropertyChanged(nameof(Minimum));
        }
      }
    }

    public double Maximum
    {
      get => Model.ValueRange.T1;
      set
      {
        if (Math.Abs(Model.ValueRange.T1 - value) > double.Epsilon)
        {
          Model.SetValueRange(new Interval(Model.ValueRange.T0, value), recolor: !RangeDragActive);
          RaisePropertyChanged(nameof(Maximum));
        }
      }
    }

    // Colors

    public bool Invert { get => Model.Invert; set { if (Model.Invert != value) { Model.Invert = value; RaisePropertyChanged(nameof(Invert)); } } }

    public double PointSize
    {
      get => Model.PointSize;
      // The model clamps the size to 1..20, so after setting 25 the getter returns 20.
      set { var v = (int)Math.Round(value); if (Model.PointSize != v) { Model.PointSize = v; RaisePropertyChanged(nameof(PointSize)); } }
    }

    public double Steps
    {
      get => Model.Steps;
      // The model turns negative step counts into 0, which disables banding.
      set { var v = (int)Math.Round(value); if (Model.Steps != v) { Model.Steps = v; RaisePropertyChanged(nameof(Steps)); } }
    }

    public bool HideOutOfRange { get => Model.HideOutOfRange; set { if (Model.HideOutOfRange != value) { Model.HideOutOfRange = value; RaisePropertyChanged(nameof(HideOutOfRange)); } } }

    public double Shift { get => Model.Shift; set { if (Model.Shift != value) { Model.Shift = value; RaisePropertyChanged(nameof(Shift)); } } }

    public bool SetPointColors { get => Model.SetPointColors; set { if (Model.SetPointColors != value) { Model.SetPointColors = value; RaisePropertyChanged(nameof(SetPointColors)); } } }
    public bool RemoveHiddenOnApply { get => Model.RemoveHiddenOnApply; set { if (Model.RemoveHiddenOnApply != value) { Model.RemoveHiddenOnApply = value; RaisePropertyChanged(nameof(RemoveHiddenOnApply)); } } }
    public bool ShowLegend { get => Model.ShowLegend; set { if (Model.ShowLegend != value) { Model.ShowLegend = value; RaisePropertyChanged(nameof(ShowLegend)); } } }

    // Histogram

    public double DataMin { get; private set; }
    public double DataMax { get; private set; }
    public int[] HistogramBins { get; private set; }
    public int HistogramPeak { get; private set; }
    public bool HasValueData { get; private set; }

    /// <summary>
    /// Recomputes the point value histogram over the configured point clouds, sampling
    /// large clouds down to a fixed budget so the cost stays independent of point count.
    /// </summary>
    public void RefreshHistogram(int binCount = 128)
    {
      var clouds = new List<Rhino.Geometry.PointCloud>();
      long total = 0;
      foreach (var cloud in Model.Clouds())
      {
        clouds.Add(cloud);
        total += cloud.Count;
      }

      if (total == 0)
      {
        HasValueData = false;
        DataMin = 0.0;
        DataMax = 1.0;
        HistogramBins = null;
        HistogramPeak = 0;
        RaisePropertyChanged(nameof(HistogramBins));
        return;
      }

      // Every stride-th point of each cloud is read, starting at index 0. For example, 1,000,000
      // points give stride 5.
      var stride = (int)Math.Max(1L, total / HistogramSampleBudget);
      // Adds one slot per cloud, because each cloud contributes its index-0 point however short it
      // is.
      var samples = new List<double>((int)Math.Min(total, HistogramSampleBudget) + clouds.Count);
      var mn = double.MaxValue;
      var mx = double.MinValue;

      foreach (var cloud in clouds)
      {
        var n = cloud.Count;
        for (var i = 0; i < n; i += stride)
        {
          var v = cloud[i].PointValue;
          samples.Add(v);
          if (v < mn) mn = v;
          if (v > mx) mx = v;
        }
      }

      HasValueData = true;

      // All sampled values are equal, so there is no span to bin. DataMax is set one above DataMin
      // so the range sliders still get a non-empty interval.
      if (mn >= mx)
      {
        DataMin = mn;
        DataMax = mn + 1.0;
        HistogramBins = null;
        HistogramPeak = 0;
        RaisePropertyChanged(nameof(HistogramBins));
        return;
      }

      var bins = new int[binCount];
      var span = mx - mn;
      foreach (var v in samples)
      {
        // With mn 0, mx 10 and 128 bins, v = 10 maps to 128 and is pulled back into the last bin.
        // DataMin and DataMax come from the samples alone, so skipped points may lie outside them.
        var b = (int)(((v - mn) / span) * binCount);
        if (b >= binCount) b = binCount - 1;
        else if (b < 0) b = 0;
        bins[b]++;
      }

      var peak = 0;
      for (var i = 0; i < bins.Length; i++) if (bins[i] > peak) peak = bins[i];

      DataMin = mn;
      DataMax = mx;
      HistogramBins = bins;
      HistogramPeak = peak;
      RaisePropertyChanged(nameof(HistogramBins));
    }

    public void RecomputeRange()
    {
      RefreshHistogram();
      if (HasValueData)
      {
        // Setting ValueRange clears the model's colour cache and redraws when the range changes.
        Model.ValueRange = new Interval(DataMin, DataMax);
        RaisePropertyChanged(nameof(Minimum));
        RaisePropertyChanged(nameof(Maximum));
      }
    }

    /// <summary>Re-colours the point clouds once a range-slider drag has been committed.</summary>
    public void CommitRange() => Model.InvalidateColorCache();

    /// <summary>
    /// Counts every point of every qualifying cloud, not the histogram samples, and rescans the
    /// clouds on each read.
    /// </summary>
    public long TotalPointsInMode
    {
      get
      {
        long total = 0;
        foreach (var cloud in Model.Clouds())
        {
          total += cloud.Count;
        }
        return total;
      }
    }
  }
}
