// Stand-in for the host's item (hatch boundary) colour sources; kept in a namespace the plug-in's callers import and the kernel's files do not, so the kernel's own ItemColorSource stays unambiguous.
namespace Rhino.Input.Custom
{
  public enum ItemColorSource
  {
    ColorFromLayer = 0,
    ColorFromObject = 1,
    ColorFromMaterial = 2,
    ColorFromParent = 3
  }
}
