// Stand-in for the host's kinds of mesh settings page: which meshing parameters the page edits.
namespace Rhino.UI.Internal.MeshingUI
{
  public enum PageStyle
  {
    Document = 0,
    Custom = 1,
    STL = 2,
    Analysis = 3,
    ParamsOnly = 4
  }
}
