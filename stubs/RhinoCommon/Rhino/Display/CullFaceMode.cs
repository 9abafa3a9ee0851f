// Stand-in for the host's face-culling modes.
namespace Rhino.Display
{
  public enum CullFaceMode
  {
    DrawFrontAndBack = 0,
    DrawFrontFaces = 1,
    DrawBackFaces = 2
  }
}
