// Stand-in for an edge of the host's boundary representation: a straight segment between faces.
using System;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class BrepEdge : Curve
  {
    readonly Line m_line;
    internal BrepEdge(Brep brep, int index, Line line) { Brep = brep; EdgeIndex = index; m_line = line; Domain = new Interval(0, line.Length); }
    public Brep Brep { get; }
    public int EdgeIndex { get; }
    public ComponentIndex ComponentIndex() { return new ComponentIndex(ComponentIndexType.BrepEdge, EdgeIndex); }
    internal override Point3d Evaluate(double t) { var d = Domain; return m_line.PointAt(d.Length == 0 ? 0 : (t - d.T0) / d.Length); }
    public override double GetLength() { return m_line.Length; }
    public override bool IsPolyline() { return true; }
    public override bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(new[] { m_line.From, m_line.To }); return true; }
    public Curve EdgeCurve => new LineCurve(m_line);
    public BrepVertex StartVertex => VertexAt(m_line.From);
    public BrepVertex EndVertex => VertexAt(m_line.To);
    /// <summary>
    /// The vertex is found by position: the first vertex of the brep within 1e-9 of the end point,
    /// or null when none lies there. RhinoCommon instead takes the vertex from the edge's topology.
    /// </summary>
    BrepVertex VertexAt(Point3d p)
    {
      var vertices = Brep.Vertices;
      for (int i = 0; i < vertices.Count; i++) if (vertices[i].Location.EpsilonEquals(p, 1e-9)) return vertices[i];
      return null;
    }
    public Curve DuplicateCurve() { return new LineCurve(m_line); }
    /// <summary>Indices of the faces that hold the edge.</summary>
    public int[] AdjacentFaces()
    {
      var result = new System.Collections.Generic.List<int>();
      for (int f = 0; f < Brep.m_faces.Count; f++)
      {
        var loop = Brep.m_faces[f];
        for (int i = 0; i < loop.Count; i++)
        {
          var a = loop[i]; var b = loop[(i + 1) % loop.Count];
          if ((a.EpsilonEquals(m_line.From, 1e-9) && b.EpsilonEquals(m_line.To, 1e-9)) || (a.EpsilonEquals(m_line.To, 1e-9) && b.EpsilonEquals(m_line.From, 1e-9))) { result.Add(f); break; }
        }
      }
      return result.ToArray();
    }
    /// <summary>Indices (in Brep.Trims) of the face loop segments that run along the edge.</summary>
    public int[] TrimIndices()
    {
      var result = new System.Collections.Generic.List<int>();
      var trims = Brep.Trims;
      for (int i = 0; i < trims.Count; i++)
      {
        var s = trims[i].Segment;
        if ((s.From.EpsilonEquals(m_line.From, 1e-9) && s.To.EpsilonEquals(m_line.To, 1e-9)) || (s.From.EpsilonEquals(m_line.To, 1e-9) && s.To.EpsilonEquals(m_line.From, 1e-9))) result.Add(i);
      }
      return result.ToArray();
    }
    /// <summary>One trim per face that uses the edge.</summary>
    public int TrimCount => AdjacentFaces().Length;
    /// <summary>
    /// The adjacency counts faces whose loops hold the segment; a face counts once even if its loop
    /// runs along the edge twice.
    /// </summary>
    public EdgeAdjacency Valence { get { int n = AdjacentFaces().Length; return n == 1 ? EdgeAdjacency.Naked : n == 2 ? EdgeAdjacency.Interior : n > 2 ? EdgeAdjacency.NonManifold : EdgeAdjacency.None; } }
  }
}
