// Stand-in for the host's angular dimension document object.
namespace Rhino.DocObjects
{
  public class AngularDimensionObject : DimensionObject
  {
    internal AngularDimensionObject() { }
  }
}
