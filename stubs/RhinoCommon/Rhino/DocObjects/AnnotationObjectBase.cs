// Stand-in for the host's annotation document object.
namespace Rhino.DocObjects
{
  public class AnnotationObjectBase : RhinoObject
  {
    internal AnnotationObjectBase() { }
  }
}
