// Stand-in for the host's poly curve: segments joined end to end, segment i over parameters [i, i+1].
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class PolyCurve : Curve
  {
    List<Curve> m_segments = new List<Curve>();
    public PolyCurve() { }
    public int SegmentCount => m_segments.Count;
    public Curve SegmentCurve(int index) { return m_segments[index]; }
    /// <summary>The poly curve parameters segment i spans: [i, i+1].</summary>
    public Interval SegmentDomain(int segmentIndex) { return new Interval(segmentIndex, segmentIndex + 1); }
    public override Interval Domain { get { return new Interval(0, m_segments.Count); } set { } }
    /// <summary>Puts the segments of nested poly curves in place of them; true when there was nesting.</summary>
    public bool RemoveNesting()
    {
      bool nested = false;
      var flat = new List<Curve>();
      foreach (var s in m_segments)
      {
        if (s is PolyCurve pc) { nested = true; pc.RemoveNesting(); for (int i = 0; i < pc.SegmentCount; i++) flat.Add(pc.SegmentCurve(i)); }
        else flat.Add(s);
      }
      m_segments = flat;
      return nested;
    }
    public bool Append(Curve curve) { if (curve == null) return false; m_segments.Add(curve.DuplicateCurve()); return true; }
    public bool Append(Line line) { return Append(new LineCurve(line)); }
    public bool Append(Arc arc) { return Append(new ArcCurve(arc)); }
    /// <summary>Adds the curve as the last segment even where it does not start at the end.</summary>
    public bool AppendSegment(Curve curve) { return Append(curve); }
    /// <summary>The segment holding the poly curve parameter (segment i spans [i, i+1]); -1 outside.</summary>
    public int SegmentIndex(double polycurveParameter)
    {
      if (m_segments.Count == 0 || polycurveParameter < 0 || polycurveParameter > m_segments.Count) return -1;
      return Math.Min(m_segments.Count - 1, (int)Math.Floor(polycurveParameter));
    }
    /// <summary>The segment's own parameter at the poly curve parameter.</summary>
    public double SegmentCurveParameter(double polycurveParameter)
    {
      int i = SegmentIndex(polycurveParameter);
      if (i < 0) return RhinoMath.UnsetValue;
      return m_segments[i].Domain.ParameterAt(polycurveParameter - i);
    }
    internal bool Prepend(Curve curve) { if (curve == null) return false; m_segments.Insert(0, curve.DuplicateCurve()); return true; }
    public Curve[] Explode() { return m_segments.Select(s => s.DuplicateCurve()).ToArray(); }
    public override bool IsValid => base.IsValid && m_segments.Count > 0;
    internal override IEnumerable<double> BreakParameters()
    {
      for (int i = 1; i < m_segments.Count; i++) yield return i;
    }
    internal override Point3d Evaluate(double t)
    {
      if (m_segments.Count == 0) return Point3d.Unset;
      int i = Math.Max(0, Math.Min(m_segments.Count - 1, (int)Math.Floor(t)));
      var seg = m_segments[i];
      return seg.PointAt(seg.Domain.ParameterAt(t - i));
    }
    public override double GetLength() { return m_segments.Sum(s => s.GetLength()); }
    public override bool IsPolyline() { return m_segments.All(s => s.IsPolyline()); }
    public override bool TryGetPolyline(out Polyline polyline)
    {
      polyline = null;
      if (!IsPolyline()) return false;
      polyline = new Polyline();
      foreach (var s in m_segments)
      {
        s.TryGetPolyline(out Polyline p);
        foreach (var pt in p) if (polyline.Count == 0 || polyline[polyline.Count - 1] != pt) polyline.Add(pt);
      }
      return true;
    }
    public override bool Reverse()
    {
      m_segments.Reverse();
      foreach (var s in m_segments) s.Reverse();
      return true;
    }
    internal override void ApplyTransform(Transform xform) { foreach (var s in m_segments) s.Transform(xform); }
    internal override IEnumerable<Point3d> DefiningPoints() { return m_segments.SelectMany(s => s.DefiningPoints()); }
    internal override IEnumerable<Point3d> AccuratePoints() { return m_segments.SelectMany(s => s.AccuratePoints()); }
    internal override GeometryBase DuplicateShallowCopy()
    {
      var c = new PolyCurve();
      foreach (var s in m_segments) c.m_segments.Add(s.DuplicateCurve());
      return c;
    }
  }
}
