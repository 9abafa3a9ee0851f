// Stand-in for the host's object linetype sources.
namespace Rhino.DocObjects
{
  public enum ObjectLinetypeSource
  {
    LinetypeFromLayer = 0,
    LinetypeFromObject = 1,
    LinetypeFromParent = 3
  }
}
