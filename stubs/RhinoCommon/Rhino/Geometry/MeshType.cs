// Stand-in for the host's mesh kinds.
namespace Rhino.Geometry
{
  public enum MeshType
  {
    Default = 0,
    Render = 1,
    Analysis = 2,
    Preview = 3,
    Any = 4
  }
}
