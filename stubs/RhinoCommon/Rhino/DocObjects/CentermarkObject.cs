// Stand-in for the host's centre mark document object.
namespace Rhino.DocObjects
{
  public class CentermarkObject : DimensionObject
  {
    internal CentermarkObject() { }
  }
}
