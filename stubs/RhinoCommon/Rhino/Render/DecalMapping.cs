// Stand-in for the host's ways of projecting a decal onto an object.
namespace Rhino.Render
{
  public enum DecalMapping
  {
    None = -1,
    Planar = 0,
    Cylindrical = 1,
    Spherical = 2,
    UV = 3,
  }
}
