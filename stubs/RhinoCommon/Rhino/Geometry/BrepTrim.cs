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
