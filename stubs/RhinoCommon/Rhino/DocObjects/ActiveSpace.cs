// Stand-in for the host's model/page spaces.
namespace Rhino.DocObjects
{
  public enum ActiveSpace
  {
    None = 0,
    ModelSpace = 1,
    PageSpace = 2,
    PageLayout = 2
  }
}
