// Stand-in for the host's dimension document object.
namespace Rhino.DocObjects
{
  public class DimensionObject : AnnotationObjectBase
  {
    internal DimensionObject() { }
  }
}
