// Stand-in for the host's texture wrapping outside the unit square.
namespace Rhino.Render
{
  public enum TextureWrapType
  {
    Clamped = 0,
    Repeating = 1
  }
}
