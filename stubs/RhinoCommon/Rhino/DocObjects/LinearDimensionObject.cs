// Stand-in for the host's linear dimension document object.
namespace Rhino.DocObjects
{
  public class LinearDimensionObject : DimensionObject
  {
    internal LinearDimensionObject() { }
  }
}
