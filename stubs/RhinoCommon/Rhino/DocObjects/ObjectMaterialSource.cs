// Stand-in for the host's object material sources.
namespace Rhino.DocObjects
{
  public enum ObjectMaterialSource
  {
    MaterialFromLayer = 0,
    MaterialFromObject = 1,
    MaterialFromParent = 3
  }
}
