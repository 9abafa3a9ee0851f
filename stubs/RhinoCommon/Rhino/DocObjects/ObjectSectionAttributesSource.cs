// Stand-in for the host's object section attribute sources.
namespace Rhino.DocObjects
{
  public enum ObjectSectionAttributesSource
  {
    FromLayer = 0,
    FromObject = 1,
    FromParent = 2,
    FromSectioner = 3
  }
}
