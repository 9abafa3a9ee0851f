using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands.PointCloudAnalysis
{
  /// <summary>
  /// Document-level state of the point cloud analysis.
  /// Kept separate from the dialog view model so that it and the display conduits
  /// can live independently from the dialog's lifetime.
  /// </summary>
  public class PointCloudAnalysisModel
  {
    /// <summary>
    /// Colored display clouds keyed by object id; each entry is reused only while its mapping
    /// checksum and point count still match.
    /// </summary>
    readonly Dictionary<Guid, CacheEntry> m_cache = new Dictionary<Guid, CacheEntry>();
    readonly HashSet<Guid> m_objects = new HashSet<Guid>();

    PointValueColorRampType m_ramp;
    bool m_invert;
    int m_steps;
    double m_shift;
    Interval m_range = new Interval(0.0, 1.0);
    bool m_hide_out_of_range;
    bool m_show_legend;
    int m_point_size = 3;

    public bool SetPointColors { get; set; } = true;

    public PointCloudAnalysisModel(uint documentSerialNumber)
    {
      DocumentSerialNumber = documentSerialNumber;
    }

    /// <summary>The document this model was created for.</summary>
    public uint DocumentSerialNumber { get; }

    public RhinoDoc Document => RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);

    // The objects the analysis applies to.

    public IReadOnlyCollection<Guid> Objects => m_objects;

    public bool ContainsObject(Guid id) => m_objects.Contains(id);

    public void SetObjects(IEnumerable<Guid> ids)
    {
      m_objects.Clear();
      foreach (var id in ids)
      {
        m_objects.Add(id);
      }
      InvalidateColorCache();
    }

    /// <summary>
    /// Point clouds the settings apply to: the configured objects that are point clouds
    /// with point values.
    /// </summary>
    public IEnumerable<PointCloud> Clouds()
    {
      var doc = Document;
      if (doc is null)
        yield break;

      foreach (var id in m_objects)
      {
        var cloud = doc.Objects.FindId(id)?.Geometry as PointCloud;
        if (cloud is not null && cloud.ContainsPointValues && cloud.Count > 0)
          yield return cloud;
      }
    }

    // Color mapping

    public Interval ValueRange
    {
      get => m_range;
      set => SetValueRange(value, true);
    }

    /// <summary>
    /// Sets the value range, optionally deferring the (potentially expensive) recolouring
    /// of point clouds until the caller explicitly invalidates the color cache.
    /// </summary>
    public void SetValueRange(Interval range, bool recolor)
    {
      // Setting an equal range is a no-op, so callers can assign freely without clearing the cache
      // and forcing a redraw.
      if (m_range == range)
        return;

      m_range = range;
      // With recolor false the range is stored but cached clouds keep their old colours until
      // InvalidateColorCache is called.
      if (recolor)
        InvalidateColorCache();
    }

    public PointValueColorRampType Ramp
    {
      get => m_ramp;
      set { if (m_ramp != value) { m_ramp = value; InvalidateColorCache(); } }
    }

    public bool Invert
    {
      get => m_invert;
      set { if (m_invert != value) { m_invert = value; InvalidateColorCache(); } }
    }

    public int Steps
    {
      get => m_steps;
      set
      {
        // Negative step counts become 0; ColorAt only bands when steps is 2 or more, so 0 and 1
        // both mean a continuous ramp.
        value = value < 0 ? 0 : value;
        if (m_steps != value) { m_steps = value; InvalidateColorCache(); }
      }
    }

    public double Shift
    {
      get => m_shift;
      set { if (m_shift != value) { m_shift = value; InvalidateColorCache(); } }
    }

    /// <summary>
    /// The domain the legend is drawn over: the shifted domain of an absolute ramp,
    /// otherwise <see cref="ValueRange"/>.
    /// </summary>
    public Interval LegendRange
    {
      get
      {
        if (PointValueColorRamp.IsAbsolute(m_ramp))
        {
          var domain = PointValueColorRamp.AbsoluteDomain(m_ramp);
          // Absolute ramps ignore ValueRange; the legend shows their fixed domain moved by Shift,
          // e.g. Dip with Shift 10 spans 10 to 100.
          return new Interval(domain.T0 + m_shift, domain.T1 + m_shift);
        }
        return m_range;
      }
    }

    public bool HideOutOfRange
    {
      get => m_hide_out_of_range;
      set { if (m_hide_out_of_range != value) { m_hide_out_of_range = value; InvalidateColorCache(); } }
    }

    public int PointSize
    {
      get => m_point_size;
      set
      {
        // Point size only affects drawing, so it redraws without clearing the colour cache.
        value = RhinoMath.Clamp(value, 1, 20);
        if (m_point_size != value) { m_point_size = value; RedrawViews(); }
      }
    }

    public bool ShowLegend
    {
      get => m_show_legend;
      set { if (m_show_legend != value) { m_show_legend = value; RedrawViews(); } }
    }

    /// <summary>
    /// When <see cref="HideOutOfRange"/> is set, <see cref="ApplyColors"/> removes the out of
    /// range points from the point cloud geometry.
    /// </summary>
    public bool RemoveHiddenOnApply { get; set; }

    /// <summary>
    /// Bakes the current analysis into the point cloud geometry of the configured objects.
    /// Returns the number of point clouds updated.
    /// </summary>
    public int ApplyColors(RhinoDoc doc)
    {
      if (doc is null)
        return 0;

      var recolor = SetPointColors;
      // Removal only happens when out-of-range points are hidden as well, so the baked cloud
      // matches what was displayed.
      var remove = m_hide_out_of_range && RemoveHiddenOnApply;
      if (!recolor && !remove)
        return 0;

      var vr = m_range;
      // The range may be stored reversed (T0 > T1), so the bounds are ordered before testing
      // points against them.
      var min = Math.Min(vr.T0, vr.T1);
      var max = Math.Max(vr.T0, vr.T1);

      var updated = 0;
      foreach (var id in m_objects)
      {
        var cloud = doc.Objects.FindId(id)?.Geometry as PointCloud;
        if (cloud is null || !cloud.ContainsPointValues || cloud.Count == 0)
          continue;

        // Edits go into a copy, and the document object is swapped through Replace rather than
        // changing the live geometry.
        var edited = (PointCloud)cloud.Duplicate();
        var removed = remove ? new List<int>() : null;
        for (var i = 0; i < edited.Count; i++)
        {
          var v = edited[i].PointValue;

          // Removed points are skipped before recolouring, and their indices are removed in one
          // batch after the loop so the indices stay valid while iterating.
          if (remove && (v < min || v > max))
          {
            removed.Add(i);
            continue;
          }

          if (recolor)
            edited[i].Color = ColorForValue(v);
        }

        if (removed is not null && removed.Count > 0)
          edited.RemoveRange(removed);

        if (doc.Objects.Replace(id, edited))
          updated++;
      }
      return updated;
    }

    /// <summary>Drops cached coloured clouds so they are rebuilt on the next draw.</summary>
    public void InvalidateColorCache()
    {
      m_cache.Clear();
      RedrawViews();
    }

    /// <summary>
    /// The coloured display cloud for a point cloud object, cached until the colour
    /// mapping or the point count changes.
    /// </summary>
    internal PointCloud GetColoredCloud(PointCloudObject obj)
    {
      var geometry = obj?.PointCloudGeometry;
      if (geometry is null || !geometry.ContainsPointValues || geometry.Count == 0)
        return null;

      // The checksum covers every setting that affects colours or visibility; a point count change
      // also rebuilds the cloud even when settings are unchanged.
      var crc = ColorMappingCrc(geometry.Count);
      if (m_cache.TryGetValue(obj.Id, out var entry) && entry.Crc == crc && entry.Count == geometry.Count)
        return entry.Colored;

      var cloud = BuildColoredCloud(geometry);
      m_cache[obj.Id] = new CacheEntry { Colored = cloud, Crc = crc, Count = geometry.Count };
      return cloud;
    }

    public Color ColorForValue(double value)
    {
      double t;
      if (PointValueColorRamp.IsAbsolute(m_ramp))
      {
        var domain = PointValueColorRamp.AbsoluteDomain(m_ramp);
        var span = domain.T1 - domain.T0;
        // A zero-width domain maps every value to the start of the ramp instead of dividing by
        // zero.
        t = span == 0.0 ? 0.0 : (value - m_shift - domain.T0) / span;
        if (PointValueColorRamp.IsCyclic(m_ramp))
          t -= Math.Floor(t);
      }
      else
      {
        // Relative ramps normalize against ValueRange; values outside it give t outside [0,1],
        // which ColorAt clamps to the end colours.
        t = m_range.NormalizedParameterAt(value);
      }
      return PointValueColorRamp.ColorAt(m_ramp, t, m_invert, m_steps);
    }

    Rhino.Geometry.PointCloud BuildColoredCloud(Rhino.Geometry.PointCloud source)
    {
      var points = source.GetPoints();
      var values = source.GetPointValues();
      var result = new Rhino.Geometry.PointCloud();

      // Hidden points are left out of the display cloud entirely rather than drawn in some colour.
      if (m_hide_out_of_range)
      {
        var vr = m_range;
        var min = Math.Min(vr.T0, vr.T1);
        var max = Math.Max(vr.T0, vr.T1);

        var kept = new List<Point3d>(points.Length);
        var colors = new List<Color>(points.Length);
        for (var i = 0; i < points.Length; i++)
        {
          if (values[i] < min || values[i] > max)
            continue;

          kept.Add(points[i]);
          colors.Add(ColorForValue(values[i]));
        }
        result.AddRange(kept, colors);
      }
      else
      {
        var colors = new Color[points.Length];
        for (var i = 0; i < points.Length; i++)
        {
          colors[i] = ColorForValue(values[i]);
        }
        result.AddRange(points, colors);
      }

      return result;
    }

    uint ColorMappingCrc(int pointCount)
    {
      // Order matters: the same values fed in a different order give a different checksum.
      var crc = RhinoMath.CRC32(0, m_range.T0);
      crc = RhinoMath.CRC32(crc, m_range.T1);
      crc = RhinoMath.CRC32(crc, (int)m_ramp);
      crc = RhinoMath.CRC32(crc, m_invert ? 1 : 0);
      crc = RhinoMath.CRC32(crc, m_steps);
      crc = RhinoMath.CRC32(crc, m_shift);
      crc = RhinoMath.CRC32(crc, m_hide_out_of_range ? 1 : 0);
      crc = RhinoMath.CRC32(crc, pointCount);
      return crc;
    }

    void RedrawViews() => Document?.Views.Redraw();

    sealed class CacheEntry
    {
      public Rhino.Geometry.PointCloud Colored;
      public uint Crc;
      public int Count;
    }
  }
}
