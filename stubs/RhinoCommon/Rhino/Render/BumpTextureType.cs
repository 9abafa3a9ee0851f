// Stand-in for the host's patterns of the built-in bump texture.
namespace Rhino.Render
{
  public enum BumpTextureType
  {
    None = 0,
    Hatch = 1,
    Crosshatch = 2,
    Dot = 3,
    Grit = 4,
    Leather = 5,
    Speckle = 6
  }
}
