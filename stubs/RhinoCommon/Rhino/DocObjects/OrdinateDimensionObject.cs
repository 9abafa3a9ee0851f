// Stand-in for the host's ordinate dimension document object.
namespace Rhino.DocObjects
{
  public class OrdinateDimensionObject : DimensionObject
  {
    internal OrdinateDimensionObject() { }
  }
}
