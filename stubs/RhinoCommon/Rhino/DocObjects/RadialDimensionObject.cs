// Stand-in for the host's radial dimension document object.
namespace Rhino.DocObjects
{
  public class RadialDimensionObject : DimensionObject
  {
    internal RadialDimensionObject() { }
  }
}
