// Stand-in for the host's text horizontal alignments.
namespace Rhino.DocObjects
{
  public enum TextHorizontalAlignment
  {
    Left = 0,
    Center = 1,
    Right = 2,
    Auto = 3,
    Justify = 4
  }
}
