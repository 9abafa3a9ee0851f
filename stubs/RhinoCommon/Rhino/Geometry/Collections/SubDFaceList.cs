// Stand-in for the faces of the host's subdivision object: the control net's faces.
namespace Rhino.Geometry.Collections
{
  public class SubDFaceList
  {
    readonly SubD m_subd;
    internal SubDFaceList(SubD subd) { m_subd = subd; }
    public int Count => m_subd.m_net?.Faces.Count ?? 0;
  }
}
