// Stand-in for an edge of the host's subdivision object: an edge of its control net.
using System.Collections.Generic;

namespace Rhino.Geometry
{
  /// <summary>
  /// Models an edge as the pair of control net vertex indices found at its position in the parent's
  /// NetEdges list; its faces come from scanning every net face for that pair.
  /// </summary>
  public class SubDEdge : SubDComponent
  {
    readonly SubD m_parent;
    readonly int m_from, m_to;
    internal SubDEdge(SubD parent, int index) : base(new ComponentIndex(ComponentIndexType.SubdEdge, index))
    {
      m_parent = parent; Index = index;
      var e = parent.NetEdges()[index];
      m_from = e.From; m_to = e.To;
    }
    public int Index { get; }
    public uint Id => (uint)(Index + 1);
    public new Rhino.Geometry.ComponentIndex ComponentIndex() { return base.ComponentIndex; }
    public SubDVertex VertexFrom => new SubDVertex(m_parent, m_from);
    public SubDVertex VertexTo => new SubDVertex(m_parent, m_to);
    List<int> Faces()
    {
      var result = new List<int>();
      var faces = m_parent.m_net.m_faces;
      for (int i = 0; i < faces.Count; i++)
      {
        var f = faces[i];
        var idx = f.IsQuad ? new[] { f.A, f.B, f.C, f.D } : new[] { f.A, f.B, f.C };
        for (int k = 0; k < idx.Length; k++)
        {
          int a = idx[k], b = idx[(k + 1) % idx.Length];
          if ((a == m_from && b == m_to) || (a == m_to && b == m_from)) { result.Add(i); break; }
        }
      }
      return result;
    }
    public int FaceCount => Faces().Count;
    /// <summary>The edge as a curve: the control net's edge line (the limit surface is not evaluated).</summary>
    public NurbsCurve ToNurbsCurve(bool clampEnds) { return new LineCurve(VertexFrom.ControlNetPoint, VertexTo.ControlNetPoint).ToNurbsCurve(); }
    public SubDFace FaceAt(int i) { var f = Faces(); return i >= 0 && i < f.Count ? new SubDFace(m_parent, f[i]) : null; }
  }
}
