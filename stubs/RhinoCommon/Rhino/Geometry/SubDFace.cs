// Stand-in for a face of the host's subdivision object: a face of its control net.
namespace Rhino.Geometry
{
  public class SubDFace : SubDComponent
  {
    readonly SubD m_parent;
    internal SubDFace(SubD parent, int index) : base(new ComponentIndex(ComponentIndexType.SubdFace, index)) { m_parent = parent; Index = index; }
    public int Index { get; }
    public uint Id => (uint)(Index + 1);
    /// <summary>The face's own colour; Color.Empty when it has none.</summary>
    public System.Drawing.Color PerFaceColor
    {
      get { return m_parent.m_face_colors.TryGetValue(Index, out var c) ? c : System.Drawing.Color.Empty; }
      set { if (value.IsEmpty) m_parent.m_face_colors.Remove(Index); else m_parent.m_face_colors[Index] = value; }
    }
  }
}
