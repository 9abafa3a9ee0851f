// Stand-in for the host's Rebuild command options: the curves to rebuild and how, shared with the
// Rebuild dialog through a pointer. Each curve is rebuilt as a NURBS curve of the degree through the
// given number of points sampled evenly on it; the deviation is the largest distance of the input
// from the result.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Rhino.Geometry
{
  public class RebuildCurveOptions
  {
    readonly Curve[] m_curves;
    GCHandle m_handle;
    int m_point_count = 10;
    int m_degree = 3;

    /// <summary>The options of a rebuild of the curves of a document (what the host's command makes).</summary>
    public RebuildCurveOptions(RhinoDoc doc, IEnumerable<Curve> curves)
    {
      RhinoDocumentSerialNumber = (int)(doc?.RuntimeSerialNumber ?? 0);
      m_curves = (curves ?? Enumerable.Empty<Curve>()).Where(c => c != null).ToArray();
      if (m_curves.Length > 0)
      {
        m_degree = Math.Max(1, m_curves.Max(c => c.Degree));
        m_point_count = Math.Max(m_degree + 1, m_curves.Max(c => PointCountOf(c)));
      }
      MinimumPointCount = m_point_count;
      MaximumPointCount = m_point_count;
      m_handle = GCHandle.Alloc(this);
    }

    /// <summary>The options behind a pointer the host's command handed on.</summary>
    public RebuildCurveOptions(IntPtr pointer)
    {
      var source = GCHandle.FromIntPtr(pointer).Target as RebuildCurveOptions ?? throw new ArgumentException("no rebuild options", nameof(pointer));
      Source = source;
    }

    /// <summary>The options this one reads and writes (itself when made from curves).</summary>
    RebuildCurveOptions Source { get; }
    RebuildCurveOptions Data => Source ?? this;

    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(Data.m_handle); }
    /// <summary>Lets go of the pointer's options (the host's command keeps its own).</summary>
    public void ReleaseIntPtr() { }

    public int RhinoDocumentSerialNumber { get; }

    static int PointCountOf(Curve c) => (c as NurbsCurve)?.Points.Count ?? c.ToNurbsCurve()?.Points.Count ?? c.Degree + 1;

    public int PointCount { get => Data.m_point_count; set => Data.m_point_count = Math.Max(Data.m_degree + 1, Math.Min(MaximumPointCountLimit, value)); }
    public int Degree
    {
      get => Data.m_degree;
      set { Data.m_degree = Math.Max(MinimumDegreeLimit, Math.Min(MaximumDegreeLimit, value)); if (Data.m_point_count < Data.m_degree + 1) Data.m_point_count = Data.m_degree + 1; }
    }
    public int MinimumDegreeLimit => 1;
    public int MaximumDegreeLimit => 11;
    public int MinimumPointCountLimit => Data.m_degree + 1;
    public int MaximumPointCountLimit => 1000;
    public int MinimumPointCount { get => Source?.MinimumPointCount ?? m_min; set { if (Source != null) Source.MinimumPointCount = value; else m_min = value; } }
    public int MaximumPointCount { get => Source?.MaximumPointCount ?? m_max; set { if (Source != null) Source.MaximumPointCount = value; else m_max = value; } }
    int m_min, m_max;
    double m_tolerance = 0.01;
    public double PointCountRangeTolerance { get => Data.m_tolerance; set => Data.m_tolerance = value; }

    /// <summary>Rebuild by range: the fewest points from min to max whose result deviates within the tolerance (max when none does).</summary>
    public void SetPointCountRange(int minimum, int maximum, double tolerance)
    {
      MinimumPointCount = Math.Max(MinimumPointCountLimit, minimum);
      MaximumPointCount = Math.Max(MinimumPointCount, maximum);
      PointCountRangeTolerance = tolerance;
      for (int count = MinimumPointCount; count <= MaximumPointCount; count++)
      {
        PointCount = count;
        if (CurrentOutputMaximumDeviation <= tolerance)
          return;
      }
    }

    public bool SubDFriendly { get => Data.m_subd; set => Data.m_subd = value; }
    bool m_subd;
    public RebuildCurveTangentMatching TangentMatching { get => Data.m_tangents; set => Data.m_tangents = value; }
    RebuildCurveTangentMatching m_tangents;
    /// <summary>End tangents can be kept on open curves only.</summary>
    public bool TangentMatchingPermitted => Data.m_curves.Any(c => !c.IsClosed);
    public RebuildCurveKinkSplitting KinkSplitting { get => Data.m_kinks; set => Data.m_kinks = value; }
    RebuildCurveKinkSplitting m_kinks;
    public int KinkSplittingToInt(RebuildCurveKinkSplitting value) => (int)value;
    public RebuildCurveKinkSplitting IntToKinkSplitting(int value) => Enum.IsDefined(typeof(RebuildCurveKinkSplitting), value) ? (RebuildCurveKinkSplitting)value : RebuildCurveKinkSplitting.None;
    /// <summary>Kinks can be split where a curve has more than one span.</summary>
    public bool KinkSplittingPermitted => Data.m_curves.Any(c => c.SpanCount > 1);
    public double KinkAngleDegrees { get => Data.m_kink_angle; set => Data.m_kink_angle = value; }
    double m_kink_angle = 5.0;
    /// <summary>0 (off) to 1 (full).</summary>
    public double SmoothingIntensity { get => Data.m_smoothing; set => Data.m_smoothing = value; }
    double m_smoothing;
    public double UniformityIntensity { get => Data.m_uniformity; set => Data.m_uniformity = value; }
    double m_uniformity;
    /// <summary>Intensities in steps of a fifth: 0 to 5.</summary>
    public int IntensityToInt(double intensity) => (int)Math.Round(Math.Max(0, Math.Min(1, intensity)) * 5);
    public double IntToIntensity(int value) => Math.Max(0, Math.Min(5, value)) / 5.0;
    public bool DeleteInputCurves { get => Data.m_delete; set => Data.m_delete = value; }
    bool m_delete = true;
    public bool OutputToCurrentLayer { get => Data.m_current_layer; set => Data.m_current_layer = value; }
    bool m_current_layer;
    public bool ShowControlPoints { get => Data.m_show_points; set => Data.m_show_points = value; }
    bool m_show_points;

    static int[] Range(IEnumerable<int> values) { var list = values.ToList(); return list.Count == 0 ? new[] { 0, 0 } : new[] { list.Min(), list.Max() }; }
    public int[] InputDegreeRange => Range(Data.m_curves.Select(c => c.Degree));
    public int[] InputPointCountRange => Range(Data.m_curves.Select(PointCountOf));
    public int[] InputSpanCountRange => Range(Data.m_curves.Select(c => c.SpanCount));
    public int[] CurrentOutputPointCountRange => Data.m_curves.Length == 0 ? new[] { 0, 0 } : new[] { PointCount, PointCount };
    public int[] CurrentOutputSpanCountRange => Data.m_curves.Length == 0 ? new[] { 0, 0 } : new[] { PointCount - Degree, PointCount - Degree };

    /// <summary>The curves as the options rebuild them.</summary>
    public Curve[] Rebuild()
    {
      return Data.m_curves.Select(c =>
      {
        var t = c.DivideByCount(PointCount - 1, true);
        return (Curve)NurbsCurve.CreateFromPoints(t.Select(c.PointAt), Degree);
      }).ToArray();
    }

    /// <summary>The largest distance of an input curve from its rebuilt curve (sampled).</summary>
    public double CurrentOutputMaximumDeviation
    {
      get
      {
        var rebuilt = Rebuild();
        double max = 0;
        for (int i = 0; i < rebuilt.Length; i++)
        {
          var input = Data.m_curves[i];
          foreach (var t in input.DivideByCount(50, true))
          {
            var p = input.PointAt(t);
            if (rebuilt[i] != null && rebuilt[i].ClosestPoint(p, out var u))
              max = Math.Max(max, p.DistanceTo(rebuilt[i].PointAt(u)));
          }
        }
        return max;
      }
    }

    /// <summary>Reads the input curves' degree, spans and points (the stand-in reads them when asked).</summary>
    public void CalculateInitialPreview() { }
  }
}
