// Stand-in for the host's leader document object.
namespace Rhino.DocObjects
{
  public class LeaderObject : AnnotationObjectBase
  {
    internal LeaderObject() { }
    public Geometry.Leader LeaderGeometry => m_geometry as Geometry.Leader;
  }
}
