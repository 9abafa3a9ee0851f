// Stand-in for a trim of the host's boundary representation: one use of an edge by a face loop.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public class BrepTrim
  {
    readonly Brep m_brep;
    readonly int m_face;
    readonly int m_segment;
    internal BrepTrim(Brep brep, int index, int face, int segment) { m_brep = brep; TrimIndex = index; m_face = face; m_segment = segment; }
    public int TrimIndex { get; }
    public BrepFace Face => m_brep.Faces[m_face];
    /// <summary>The loop segment this trim stands for, in the direction of the face loop.</summary>
    internal Line Segment { get { var loop = m_brep.m_faces[m_face]; return new Line(loop[m_segment], loop[(m_segment + 1) % loop.Count]); } }
    /// <summary>The trim runs along its loop segment, by length.</summary>
    public Interval Domain => new Interval(0, Segment.Length);
    /// <summary>The face's (u, v) parameters at the trim parameter, as x and y.</summary>
    public Point3d PointAt(double t)
    {
      var s = Segment;
      var d = Domain;
      var p = s.PointAt(d.Length == 0 ? 0 : (t - d.T0) / d.Length);
      Face.ClosestPoint(p, out double u, out double v);
      return new Point3d(u, v, 0);
    }
    /// <summary>The trim parameter at the edge parameter (both run by length, the trim against the edge when reversed).</summary>
    public bool GetTrimParameter(double edgeParameter, out double trimParameter)
    {
      double length = Segment.Length;
      trimParameter = IsReversed() ? length - edgeParameter : edgeParameter;
      return trimParameter >= -RhinoMath.SqrtEpsilon && trimParameter <= length + RhinoMath.SqrtEpsilon;
    }
    /// <summary>Where the trim lies in the face's (u, v) rectangle: on one of its sides, along a constant u (X) or v (Y), or neither.</summary>
    public IsoStatus IsoStatus
    {
      get
      {
        var d = Domain;
        Point3d a = PointAt(d.T0), b = PointAt(d.T1);
        Interval u = Face.Domain(0), v = Face.Domain(1);
        double tol = RhinoMath.SqrtEpsilon * Math.Max(1, Math.Max(u.Length, v.Length));
        bool near(double x, double y) => Math.Abs(x - y) <= tol;
        if (near(a.X, b.X))
          return near(a.X, u.Min) ? IsoStatus.West : near(a.X, u.Max) ? IsoStatus.East : IsoStatus.X;
        if (near(a.Y, b.Y))
          return near(a.Y, v.Min) ? IsoStatus.South : near(a.Y, v.Max) ? IsoStatus.North : IsoStatus.Y;
        return IsoStatus.None;
      }
    }
    /// <summary>True when the face loop runs against the direction of the trim's edge.</summary>
    public bool IsReversed()
    {
      var s = Segment;
      foreach (var edge in m_brep.Edges)
      {
        var e = new Line(edge.PointAtStart, edge.PointAtEnd);
        if (e.From.EpsilonEquals(s.From, 1e-9) && e.To.EpsilonEquals(s.To, 1e-9)) return false;
        if (e.From.EpsilonEquals(s.To, 1e-9) && e.To.EpsilonEquals(s.From, 1e-9)) return true;
      }
      return false;
    }
  }
}
