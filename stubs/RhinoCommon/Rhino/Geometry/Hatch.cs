// Stand-in for the host's hatch: planar boundary loops filled with a pattern or a gradient.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class Hatch : GeometryBase
  {
    List<Curve> m_outer = new List<Curve>();
    List<Curve> m_inner = new List<Curve>();
    Display.ColorGradient m_gradient;

    public Hatch() { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Hatch;
    public Plane Plane { get; set; } = Plane.WorldXY;
    public int PatternIndex { get; set; }
    public double PatternRotation { get; set; }
    public double PatternScale { get; set; } = 1.0;
    public Point3d BasePoint { get; set; }

    public Curve[] Get3dCurves(bool outer) { return (outer ? m_outer : m_inner).Select(c => (Curve)c.Duplicate()).ToArray(); }
    public Display.ColorGradient GetGradientFill() { return m_gradient; }
    public void SetGradientFill(Display.ColorGradient fill) { m_gradient = fill; }

    public static Hatch Create(Plane hatchPlane, Curve outerLoop, IEnumerable<Curve> innerLoops, int hatchPatternIndex, double rotationRadians, double scale)
    {
      if (outerLoop == null || !outerLoop.IsClosed) return null;
      var h = new Hatch { Plane = hatchPlane, PatternIndex = hatchPatternIndex, PatternRotation = rotationRadians, PatternScale = scale, BasePoint = hatchPlane.Origin };
      h.m_outer.Add((Curve)outerLoop.Duplicate());
      if (innerLoops != null) h.m_inner.AddRange(innerLoops.Where(c => c != null && c.IsClosed).Select(c => (Curve)c.Duplicate()));
      return h;
    }
    public static Hatch[] Create(Curve curve, int hatchPatternIndex, double rotationRadians, double scale, double tolerance)
    {
      return Create(new[] { curve }, hatchPatternIndex, rotationRadians, scale, tolerance);
    }
    /// <summary>One hatch per outermost closed planar curve; curves inside it become its holes.</summary>
    public static Hatch[] Create(IEnumerable<Curve> curves, int hatchPatternIndex, double rotationRadians, double scale, double tolerance)
    {
      var closed = (curves ?? Enumerable.Empty<Curve>()).Where(c => c != null && c.IsClosed && c.TryGetPlane(out _, Math.Max(tolerance, RhinoMath.ZeroTolerance))).ToList();
      var result = new List<Hatch>();
      foreach (var c in closed)
      {
        c.TryGetPlane(out Plane plane, Math.Max(tolerance, RhinoMath.ZeroTolerance));
        var others = closed.Where(o => o != c).ToList();
        int depth = others.Count(o => Inside(o, c.PointAtStart, plane));
        if (depth % 2 != 0) continue;
        var holes = others.Where(o => Inside(c, o.PointAtStart, plane) && closed.Count(x => x != o && Inside(x, o.PointAtStart, plane)) == depth + 1);
        var h = Create(plane, c, holes, hatchPatternIndex, rotationRadians, scale);
        if (h != null) result.Add(h);
      }
      return result.ToArray();
    }
    /// <summary>The boundary curves, the pattern lines inside them and, for solid fills with polygon boundaries, the filled face.</summary>
    public void CreateDisplayGeometry(DocObjects.HatchPattern pattern, double patternScale, out Curve[] bounds, out Line[] lines, out Brep solidBrep)
    {
      bounds = m_outer.Concat(m_inner).Select(c => (Curve)c.Duplicate()).ToArray();
      lines = new Line[0];
      solidBrep = null;
      if (pattern == null) return;
      var plane = Plane;
      var loops = m_outer.Concat(m_inner).Select(c =>
      {
        var pts = new List<Point2d>();
        var d = c.Domain;
        int n = c.TryGetPolyline(out Polyline pl) ? pl.Count - 1 : 128;
        for (int i = 0; i < n; i++) { plane.ClosestParameter(pl != null ? pl[i] : c.PointAt(d.ParameterAt((double)i / n)), out double x, out double y); pts.Add(new Point2d(x, y)); }
        return pts;
      }).ToList();
      if (pattern.FillType == DocObjects.HatchPatternFillType.Solid)
      {
        if (m_inner.Count == 0 && m_outer.Count == 1 && m_outer[0].TryGetPolyline(out Polyline outer)) solidBrep = new Brep(new[] { outer.Take(outer.Count - 1).ToList() });
        return;
      }
      var result = new List<Line>();
      foreach (var hl in pattern.HatchLines) result.AddRange(DocObjects.HatchPattern.FillLines(hl, loops, patternScale * PatternScale, PatternRotation, plane));
      lines = result.ToArray();
    }
    /// <summary>The boundary curves (pattern lines need the pattern, which the hatch keeps only by index).</summary>
    /// <summary>The hatch as a planar face; null when it has holes, which faces here cannot hold.</summary>
    public Brep ToBrep()
    {
      if (m_outer.Count != 1 || m_inner.Count > 0) return null;
      return Brep.CreatePlanarBreps(m_outer[0], RhinoMath.SqrtEpsilon)?.FirstOrDefault();
    }
    /// <summary>
    /// Returns only copies of the boundary loops here, whereas RhinoCommon decomposes the hatch
    /// into its pattern geometry.
    /// </summary>
    public GeometryBase[] Explode() { return m_outer.Concat(m_inner).Select(c => (GeometryBase)c.Duplicate()).ToArray(); }
    static bool Inside(Curve loop, Point3d point, Plane plane)
    {
      plane.ClosestParameter(point, out double px, out double py);
      var pts = new List<Point2d>();
      var d = loop.Domain;
      for (int i = 0; i < 128; i++) { plane.ClosestParameter(loop.PointAt(d.ParameterAt(i / 128.0)), out double x, out double y); pts.Add(new Point2d(x, y)); }
      bool inside = false;
      for (int i = 0, j = pts.Count - 1; i < pts.Count; j = i++)
        if ((pts[i].Y > py) != (pts[j].Y > py) && px < (pts[j].X - pts[i].X) * (py - pts[i].Y) / (pts[j].Y - pts[i].Y) + pts[i].X) inside = !inside;
      return inside;
    }

    internal override IEnumerable<Point3d> DefiningPoints() { return m_outer.SelectMany(c => c.GetBoundingBox(true).GetCorners()); }
    internal override void ApplyTransform(Transform xform)
    {
      foreach (var c in m_outer.Concat(m_inner)) c.Transform(xform);
      var p = Plane; p.Transform(xform); Plane = p;
      BasePoint = xform * BasePoint;
    }
    internal override GeometryBase DuplicateShallowCopy()
    {
      var h = (Hatch)base.DuplicateShallowCopy();
      h.m_outer = m_outer.Select(c => (Curve)c.Duplicate()).ToList();
      h.m_inner = m_inner.Select(c => (Curve)c.Duplicate()).ToList();
      return h;
    }
  }
}
