// Stand-in for the host's scales of the built-in bump patterns, smallest first.
namespace Rhino.Render
{
  public enum BumpTextureSize
  {
    XXXS = 0,
    XXS = 1,
    XS = 2,
    Small = 3,
    Medium = 4,
    Large = 5,
    XL = 6,
    XXL = 7,
    XXXL = 8,
    XXXXL = 9
  }
}
