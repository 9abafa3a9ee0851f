// Stand-in for the host's object decorations.
namespace Rhino.DocObjects
{
  public enum ObjectDecoration
  {
    None = 0,
    StartArrowhead = 1,
    EndArrowhead = 2,
    BothArrowhead = 3
  }
}
