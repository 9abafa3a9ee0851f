// Stand-in for the host's object colour sources.
namespace Rhino.DocObjects
{
  public enum ObjectColorSource
  {
    ColorFromLayer = 0,
    ColorFromObject = 1,
    ColorFromMaterial = 2,
    ColorFromParent = 3
  }
}
