using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
  /// <summary>
  /// The deviation being visualized: the settings under which it is drawn and the
  /// result of one pass over the measures.
  /// </summary>
  sealed class DeviationAnalysis : ViewModel
  {
    static readonly Color[] s_defaultColors = { Color.Blue, Color.Cyan, Color.Green, Color.Yellow, Color.Red };

    // One setting per band. `s_defaultColors[i]` and `s_colorSettings[i]` describe
    // the same band, in the same order as `DeviationBand`.
    static readonly string[] s_colorSettings = { "GoodColor", "LowColor", "MediumColor", "HighColor", "BadColor" };

    readonly double m_tolerance;
    readonly Color[] m_colors = (Color[])s_defaultColors.Clone();
    PersistentSettings m_settings;

    double m_good;
    double m_bad;
    double m_autoGood = double.NaN;
    double m_autoBad = double.NaN;
    bool m_bAutoRange;

    bool m_bAutoPointCount = true;
    int m_pointCount = DeviationAnalysis.AutomaticPointCount;

    bool m_bShowHairs;
    /// <summary>
    /// The band colors are a copy, so changing one never alters the shared defaults.
    /// </summary>
    bool m_bAutoHairScale = true;
    double m_hairScale = 10.0;
    double m_faceSize = double.NaN;

    /// <summary>The point count that "Automatic" assigns.</summary>
    internal const int AutomaticPointCount = 2000;
    /// <summary>The fewest evaluation points a "Points" entry may ask for.</summary>
    internal const int MinimumPointCount = 100;
    /// <summary>The most a "Points" entry may ask for.</summary>
    internal const int MaximumPointCount = 100000;

    /// <summary>The share of the face size that "Automatic Hair Scale" makes the largest excursion.</summary>
    internal const double AutomaticHairFraction = 0.1;

    /// <summary>The largest deviation found over the edges.</summary>
    public double EdgeDeviation { get; private set; } = double.NaN;

    /// <summary>The largest deviation found over a face.</summary>
    public double SurfaceDeviation { get; private set; } = double.NaN;

    public double MeanDeviation { get; private set; } = double.NaN;
    public double MedianDeviation { get; private set; } = double.NaN;
    public double StandardDeviation { get; private set; } = double.NaN;
    public double MinimumDeviation { get; private set; } = double.NaN;

    /// <summary>Fires whenever anything the display depends on changed.</summary>
    public event EventHandler Changed;

    public int Version { get; private set; }

    /// <summary>
    /// Falls back to the tolerance and ten times the tolerance when the given
    /// thresholds do not hold together.
    /// </summary>
    public DeviationAnalysis(double tolerance, double good = double.NaN, double bad = double.NaN)
    {
      m_tolerance = tolerance;

      // The constructor runs before m_settings is set, so neither call writes back to the
      // settings.
      if (!SetThresholds(good, bad))
        SetThresholds(tolerance, 10.0 * tolerance);
    }

    /// <summary>
    /// Reads an analysis from the settings with which it was last written.
    /// </summary>
    public static DeviationAnalysis Load(PersistentSettings settings, double tolerance, bool bInteractive)
    {
      double good = settings.GetDouble("GoodDeviation", tolerance);
      double bad = settings.GetDouble("BadDeviation", 10.0 * tolerance);

      var analysis = new DeviationAnalysis(tolerance, good, bad)
      {
        m_bAutoRange = settings.GetBool("AutoRange", true),
        m_bAutoPointCount = settings.GetBool("AutoPointCount", true),
        m_pointCount = settings.GetInteger("PointCount",
          DeviationAnalysis.AutomaticPointCount, DeviationAnalysis.MinimumPointCount,
          DeviationAnalysis.MaximumPointCount),
        m_bShowHairs = settings.GetBool("ShowHairs", false),
        m_bAutoHairScale = settings.GetBool("AutoHairScale", true)
      };

      // A scale that gets read back negative or zero, having once been wrong or
      // corrupted, shows no hairs at all — so only a sensible value is kept.
      double hairScale = settings.GetDouble("HairScale", 10.0);
      if (hairScale > 0.0)
        analysis.m_hairScale = hairScale;

      for (int i = 0; i < s_colorSettings.Length; i++)
        analysis.m_colors[i] = settings.GetColor(s_colorSettings[i], s_defaultColors[i]);

      // A scripted evaluation shows nothing and asks nothing, so it always uses the
      // automatic point count rather than whatever a past interactive session left behind.
      if (!bInteractive)
        analysis.m_bAutoPointCount = true;

      analysis.m_settings = settings;
      return analysis;
    }

    /// <summary>The threshold at or below which a deviation is good.</summary>
    public double Good { get { return UsesAutoRange ? m_autoGood : m_good; } }

    /// <summary>The threshold at or above which a deviation is bad.</summary>
    public double Bad { get { return UsesAutoRange ? m_autoBad : m_bad; } }

    /// <summary>True when the thresholds are derived from the results rather than from the spin buttons.</summary>
    bool UsesAutoRange => m_bAutoRange && !double.IsNaN(m_autoGood);

    /// <summary>The point that divides the low band from the medium one.</summary>
    public double Medium { get { return (2.0 * Good + Bad) / 3.0; } }

    /// <summary>The point that divides the medium band from the high one.</summary>
    public double High { get { return (Good + 2.0 * Bad) / 3.0; } }

    /// <summary>
    /// Restates the thresholds. Declines a pair that could not hold together, so a
    /// spin button that asks for one does not have to second-guess the other.
    /// </summary>
    public bool SetThresholds(double good, double bad)
    {
      // Written as negated comparisons so a NaN in either argument fails them; for example good
      // 0.1 with bad 0.1 is declined because bad must exceed good.
      if (!(good >= 0.0) || !(bad > good) || double.IsInfinity(bad))
        return false;

      // Nothing is stored, versioned or raised when the pair is unchanged, so a repeated request
      // does not rebuild the display.
      if (good != m_good || bad != m_bad)
      {
        m_good = good;
        m_bad = bad;
        m_settings?.SetDouble("GoodDeviation", good);
        m_settings?.SetDouble("BadDeviation", bad);
        // Version is what the cached bands and map compare against, so every change that alters a
        // color or band must bump it.
        Version++;
        Changed?.Invoke(this, EventArgs.Empty);
      }

      return true;
    }

    /// <summary>True to recompute the thresholds from each fresh set of results.</summary>
    public bool AutoRange
    {
      get { return m_bAutoRange; }
      set
      {
        if (value == m_bAutoRange)
          return;

        m_bAutoRange = value;
        m_settings?.SetBool("AutoRange", value);
        Version++;
        RaisePropertyChanged();
        Changed?.Invoke(this, EventArgs.Empty);
      }
    }

    #region Drawing

    /// <summary>The band a deviation falls into, using the thresholds.</summary>
    public DeviationBand BandOf(double deviation)
    {
      // Good is inclusive and the other bounds exclusive, so a deviation equal to Medium falls
      // into the medium band and one equal to Bad is bad.
      if (deviation <= Good)
        return DeviationBand.Good;
      if (deviation < Medium)
        return DeviationBand.Low;
      if (deviation < High)
        return DeviationBand.Medium;
      if (deviation < Bad)
        return DeviationBand.High;
      return DeviationBand.Bad;
    }

    public Color ColorOf(DeviationBand band)
    {
      return m_colors[(int)band];
    }

    public Color ColorOf(double deviation)
    {
      // A NaN deviation has no band and is drawn gray.
      return double.IsNaN(deviation) ? Color.Gray : ColorOf(BandOf(deviation));
    }

    public Eto.Drawing.Color GoodColor { get => m_colors[(int)DeviationBand.Good].ToEto(); set => SetColor(DeviationBand.Good, value); }
    public Eto.Drawing.Color LowColor { get => m_colors[(int)DeviationBand.Low].ToEto(); set => SetColor(DeviationBand.Low, value); }
    public Eto.Drawing.Color MediumColor { get => m_colors[(int)DeviationBand.Medium].ToEto(); set => SetColor(DeviationBand.Medium, value); }
    public Eto.Drawing.Color HighColor { get => m_colors[(int)DeviationBand.High].ToEto(); set => SetColor(DeviationBand.High, value); }
    public Eto.Drawing.Color BadColor { get => m_colors[(int)DeviationBand.Bad].ToEto(); set => SetColor(DeviationBand.Bad, value); }

    /// <summary>
    /// The caller's property name is passed on, so each color property raises its own change
    /// notification.
    /// </summary>
    void SetColor(DeviationBand band, Eto.Drawing.Color value, [CallerMemberName] string propertyName = null)
    {
      // Compared by ARGB value, because `System.Drawing.Color.Equals` also compares
      // how a color was named, not only what it is.
      if (value.ToSystemDrawing().ToArgb() == m_colors[(int)band].ToArgb())
        return;

      m_colors[(int)band] = value.ToSystemDrawing();
      m_settings?.SetColor(s_colorSettings[(int)band], value.ToSystemDrawing());
      Version++;
      RaisePropertyChanged(propertyName);
      Changed?.Invoke(this, EventArgs.Empty);
    }

    #endregion

    /// <summary>The number of evaluation points the next measurement uses.</summary>
    public int FacePointCount { get { return m_bAutoPointCount ? AutomaticPointCount : m_pointCount; } }

    /// <summary>True to use the automatic point count, which is the default.</summary>
    public bool AutoPointCount
    {
      get { return m_bAutoPointCount; }
      set
      {
        if (value == m_bAutoPointCount)
          return;

        m_bAutoPointCount = value;
        m_settings?.SetBool("AutoPointCount", value);
        // This changes only the next measurement, not the drawing, so Version is left alone.
        RaisePropertyChanged();
        Changed?.Invoke(this, EventArgs.Empty);
      }
    }

    /// <summary>
    /// The number of sample points a surface is measured at when "Automatic" is off.
    /// Clamped to [100, 100000].
    /// </summary>
    public int PointCount
    {
      get { return m_pointCount; }
      set
      {
        // A value of 50 becomes 100 and 250000 becomes 100000 before the comparison, so an
        // out-of-range entry that clamps to the current count changes nothing.
        value = Math.Max(DeviationAnalysis.MinimumPointCount, Math.Min(DeviationAnalysis.MaximumPointCount, value));

        if (value == m_pointCount)
          return;

        m_pointCount = value;
        m_settings?.SetInteger("PointCount", value);
        RaisePropertyChanged();
        Changed?.Invoke(this, EventArgs.Empty);
      }
    }

    /// <summary>True to draw the distance of each point from its counterpart as a hair.</summary>
    public bool ShowHairs
    {
      get { return m_bShowHairs; }
      set
      {
        if (value == m_bShowHairs)
          return;

        m_bShowHairs = value;
        m_settings?.SetBool("ShowHairs", value);
        RaisePropertyChanged();
        Changed?.Invoke(this, EventArgs.Empty);
      }
    }

    /// <summary>True to scale the hairs to the deviation that was measured, which is the default.</summary>
    public bool AutoHairScale
    {
      get { return m_bAutoHairScale; }
      set
      {
        if (value == m_bAutoHairScale)
          return;

        m_bAutoHairScale = value;
        m_settings?.SetBool("AutoHairScale", value);
        RaisePropertyChanged();
        Changed?.Invoke(this, EventArgs.Empty);
      }
    }

    /// <summary>
    /// The factor by which a hair's distance is drawn. "Automatic Hair Scale" gives it
    /// so that the largest deviation is drawn at a tenth of the face size; otherwise
    /// the manual value is used.
    /// </summary>
    public double EffectiveHairScale
    {
      get
      {
        double max = AutomaticScale;
        // For a face size of 20 and a largest deviation of 0.5, the scale is 0.1 * 20 / 0.5 = 4,
        // making the longest hair 2 long.
        if (m_bAutoHairScale && m_faceSize > 0.0 && max > 0.0)
          return AutomaticHairFraction * m_faceSize / max;
        return m_hairScale;
      }
    }

    double AutomaticScale
    {
      get
      {
        if (double.IsNaN(SurfaceDeviation) || double.IsInfinity(SurfaceDeviation) || SurfaceDeviation < 0.0)
          return double.NaN;
        // Never below the tolerance, so a near-zero deviation does not blow the hair scale or the
        // thresholds up.
        return Math.Max(SurfaceDeviation, m_tolerance);
      }
    }

    /// <summary>
    /// The factor by which a hair's distance is drawn, used when the scale is not
    /// derived from the results.
    /// </summary>
    public double HairScale
    {
      get { return m_hairScale; }
      set
      {
        // Zero, negative and NaN values are ignored, since they would show no hairs.
        if (!(value > 0.0) || value == m_hairScale)
          return;

        m_hairScale = value;
        m_settings?.SetDouble("HairScale", value);
        RaisePropertyChanged();
        Changed?.Invoke(this, EventArgs.Empty);
      }
    }

    /// <summary>How many evaluation points the last pass produced.</summary>
    public int EvaluatedPoints { get; private set; }

    /// <summary>
    /// Records the result of one pass: <paramref name="edgeDeviation"/> and
    /// <paramref name="surfaceDeviation"/>, the extents the caller measured off its
    /// curves and surfaces, and the statistics of the points that were drawn.
    /// </summary>
    public void SetResults(double edgeDeviation, double surfaceDeviation, BrepDeviationMeasure[] measures, Func<int, BrepDeviationSample, bool> keep, double faceSize)
    {
      m_faceSize = faceSize;

      var samples = DeviationDisplay.DrawnSamples(measures, keep).Select(drawn => drawn.Sample.Deviation).ToList();
      samples.Sort();

      int n = samples.Count;
      EvaluatedPoints = n;
      MeanDeviation = n > 0 ? samples.Average() : double.NaN;
      // Samples are sorted first; with four samples the median is the mean of the second and
      // third.
      MedianDeviation = n == 0 ? double.NaN : n % 2 == 1 ? samples[n / 2] : 0.5 * (samples[n / 2 - 1] + samples[n / 2]);

      double mean = MeanDeviation;
      // Sample standard deviation, dividing by n - 1; a single sample gives 0 and none gives NaN.
      StandardDeviation = n > 1 ? Math.Sqrt(samples.Sum(d => (d - mean) * (d - mean)) / (n - 1)) : n == 1 ? 0.0 : double.NaN;
      MinimumDeviation = n > 0 ? samples[0] : double.NaN;
      EdgeDeviation = edgeDeviation;
      SurfaceDeviation = surfaceDeviation;

      // The automatic thresholds lie at an eighth and at seven eighths of the
      // automatic scale.
      double automaticScale = AutomaticScale;
      bool haveScale = automaticScale > 0.0;
      m_autoGood = haveScale ? automaticScale / 8.0 : double.NaN;
      // An automatic scale of 0.8 gives thresholds of 0.1 and 0.7. Without a positive scale both
      // are NaN, which turns auto range off until the next pass.
      m_autoBad = haveScale ? 7.0 * automaticScale / 8.0 : double.NaN;

      Version++;
      Changed?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// The statistics of the last pass, as text.
    /// </summary>
    public string FormatResults()
    {
      // Invariant culture keeps the numbers formatted the same whatever the user's locale.
      string F(double d) => d.ToString("G7", CultureInfo.InvariantCulture);
      return string.Format(Localization.LocalizeString("Evaluated points: {0}\n", 214), EvaluatedPoints) +
        string.Format(Localization.LocalizeString("Average distance: {0}\n", 215), F(MeanDeviation)) +
        string.Format(Localization.LocalizeString("Median distance: {0}\n", 216), F(MedianDeviation)) +
        string.Format(Localization.LocalizeString("Standard deviation: {0}\n", 217), F(StandardDeviation)) +
        string.Format(Localization.LocalizeString("Maximum distance: {0}\n", 218), F(SurfaceDeviation)) +
        string.Format(Localization.LocalizeString("Minimum distance: {0}\n", 3607), F(MinimumDeviation)) +
        string.Format(Localization.LocalizeString("Edge deviation: {0}\n", 3627), F(EdgeDeviation));
    }
  }

  /// <summary>How a <see cref="DeviationAnalysis"/> is drawn: as points floating on the surface, or as a coloring map over it.</summary>
  abstract class DeviationDisplay
  {
    /// <summary>
    /// The setting under which the display mode is stored, "Points" or "Map".
    /// </summary>
    internal const string Setting = "DeviationDisplay";

    /// <summary>Asks for the evaluation this display needs — points, or a sampled mesh over the surface.</summary>
    public abstract void Configure(BrepDeviationOptions options);

    /// <summary>
    /// True when "To Faces" has a visible consequence for this display.
    /// </summary>
    public abstract bool DrawsMeasuresToFace { get; }

    /// <summary>Takes the measures apart into this display's own form of them.</summary>
    /// <remarks>
    /// Only the points display uses "To Faces"; "toFace" is ignored by the map.
    /// </remarks>
    public abstract void SetMeasures(BrepDeviationMeasure[] measures, bool toFace, Func<int, BrepDeviationSample, bool> keep);

    /// <summary>The extents of what the last measurement found.</summary>
    public abstract BoundingBox GetBoundingBox(DeviationAnalysis analysis);

    /// <summary>Draws what the last measurement found.</summary>
    public abstract void Draw(DisplayPipeline display, DeviationAnalysis analysis);

    public static DeviationDisplay Create(PersistentSettings settings)
    {
      // Points unless "Map" is asked for: an absent entry and the "Points" form
      // both draw points, and an unrecognized value is never worth drawing nothing.
      bool bMap = string.Equals(settings.GetString(DeviationDisplay.Setting, string.Empty), "Map", StringComparison.OrdinalIgnoreCase);
      return bMap ? (DeviationDisplay)new DeviationMapDisplay() : new DeviationPointsDisplay();
    }

    /// <summary>
    /// Every drawn sample of the measures, with the index of the measure that produced it.
    /// </summary>
    /// <remarks>
    /// Only samples with a counterpart and a deviation are drawn, and of those only the
    /// ones <paramref name="keep"/> accepts, when it is given.
    /// </remarks>
    public static IEnumerable<(int FaceIndex, BrepDeviationSample Sample)> DrawnSamples(BrepDeviationMeasure[] measures, Func<int, BrepDeviationSample, bool> keep)
    {
      // A null array yields nothing rather than throwing.
      for (int k = 0; measures != null && k < measures.Length; k++)
      {
        var measure = measures[k];
        if (measure == null)
          continue;

        foreach (var sample in measure.Samples)
        {
          if (!sample.HasCounterpart || double.IsNaN(sample.Deviation))
            continue;

          if (keep == null || keep(k, sample))
            yield return (k, sample);
        }
      }
    }

    public virtual bool DrawsHairs => false;
  }

  /// <summary>The points display: the sample points colored by how far each is from its counterpart, with an optional hair per point for the distance itself.</summary>
  sealed class DeviationPointsDisplay : DeviationDisplay
  {
    /// <summary>
    /// One list per band, indexed by the band's integer value, which assumes the bands number from
    /// zero without gaps.
    /// </summary>
    static readonly int s_bandCount = Enum.GetValues(typeof(DeviationBand)).Length;

    readonly List<Point3d> m_points = new List<Point3d>();
    readonly List<Vector3d> m_towardsRefit = new List<Vector3d>();
    readonly List<double> m_deviations = new List<double>();

    // Kept in bands, so each color is drawn in one call per redraw.
    List<Point3d>[] m_bands;
    List<Line>[] m_hairs;
    int m_bandsVersion;
    double m_hairScale;

    readonly PointStyle m_style;
    /// <summary>
    /// Used when the wireframe display mode cannot be found.
    /// </summary>
    readonly float m_radius = 1;

    public DeviationPointsDisplay()
    {
      // The dots take the wireframe display mode's point cloud style, at half its radius.
      var attributes = DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId)?.DisplayAttributes;
      if (attributes != null)
      {
        m_style = attributes.PointCloudStyle;
        m_radius = attributes.PointCloudRadius * 0.5f;
      }
    }

    /// <summary>The points display reads each point's deviation, so it keeps the samples.</summary>
    public override void Configure(BrepDeviationOptions options)
    {
      options.KeepSamples = true;
    }

    public override bool DrawsMeasuresToFace => true;

    public override bool DrawsHairs => true;

    /// <summary>
    /// The measures as points with the vector towards their counterpart, keeping each
    /// point's distance, from which its color follows.
    /// </summary>
    public override void SetMeasures(BrepDeviationMeasure[] measures, bool toFace, Func<int, BrepDeviationSample, bool> keep)
    {
      m_points.Clear();
      m_towardsRefit.Clear();
      m_deviations.Clear();
      // Clearing the cached bands forces them to be rebuilt from the new points on the next draw.
      m_bands = null;
      m_hairs = null;

      foreach (var drawn in DeviationDisplay.DrawnSamples(measures, keep))
      {
        var line = drawn.Sample.Line;

        m_points.Add(toFace ? line.To : line.From);
        // The vector always points from the drawn point to the other end, so hairs grow away from
        // whichever side is shown.
        m_towardsRefit.Add(toFace ? line.From - line.To : line.To - line.From);
        m_deviations.Add(drawn.Sample.Deviation);
      }
    }

    /// <summary>The surface points that were drawn.</summary>
    public IReadOnlyList<Point3d> Points => m_points;

    public override BoundingBox GetBoundingBox(DeviationAnalysis analysis)
    {
      if (m_points.Count == 0)
        return BoundingBox.Empty;

      var bbox = new BoundingBox(m_points);
      if (analysis.ShowHairs)
      {
        foreach (var hair in HairLines(analysis))
          bbox.Union(hair.To);
      }
      return bbox;
    }

    /// <summary>The hairs that are drawn, one per point, towards its counterpart,
    /// scaled by the effective hair scale.</summary>
    public IEnumerable<Line> HairLines(DeviationAnalysis analysis)
    {
      SortIntoBands(analysis);
      return m_hairs?.SelectMany(band => band) ?? Enumerable.Empty<Line>();
    }

    void SortIntoBands(DeviationAnalysis analysis)
    {
      if (m_points.Count == 0)
        return;

      // The hair scale is compared as well, because it can change with a new face size without
      // Version changing.
      if (m_bands != null && m_bandsVersion == analysis.Version && m_hairScale == analysis.EffectiveHairScale)
        return;

      m_bands = new List<Point3d>[s_bandCount];
      m_hairs = new List<Line>[s_bandCount];
      for (int i = 0; i < s_bandCount; i++)
      {
        m_bands[i] = new List<Point3d>();
        m_hairs[i] = new List<Line>();
      }

      double scale = analysis.EffectiveHairScale;

      for (int i = 0; i < m_points.Count; i++)
      {
        int band = (int)analysis.BandOf(m_deviations[i]);
        m_bands[band].Add(m_points[i]);
        m_hairs[band].Add(new Line(m_points[i], m_points[i] + scale * m_towardsRefit[i]));
      }

      m_bandsVersion = analysis.Version;
      m_hairScale = scale;
    }

    public override void Draw(DisplayPipeline display, DeviationAnalysis analysis)
    {
      if (m_points.Count == 0)
        return;

      SortIntoBands(analysis);

      // The hair of band k in its band's color, so the two agree by construction
      // rather than by two recomputations of the same distances.
      if (analysis.ShowHairs)
      {
        for (int k = 0; k < s_bandCount; k++)
        {
          if (m_hairs[k].Count > 0)
            display.DrawLinesNoClip(m_hairs[k], analysis.ColorOf((DeviationBand)k), 1);
        }
      }

      // The points are biased towards the camera, so they draw over the hairs and
      // the surface they lie on.
      ZBiasMode savedBias = display.ZBiasMode;
      display.ZBiasMode = ZBiasMode.TowardsCamera;

      for (int k = 0; k < s_bandCount; k++)
      {
        if (m_bands[k].Count > 0)
          display.DrawPoints(m_bands[k], m_style, m_radius, analysis.ColorOf((DeviationBand)k));
      }

      // The previous bias is restored so later drawing in the same pipeline is unaffected.
      display.ZBiasMode = savedBias;
    }
  }
}
