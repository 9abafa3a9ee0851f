// Stand-in for the host's texture spaces.
namespace Rhino.Render
{
  public enum TextureSpace
  {
    Single = 0,
    Divided = 1,
    ObjectSpace = 2
  }
}
