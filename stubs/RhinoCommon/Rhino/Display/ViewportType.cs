// Stand-in for the host's viewport kinds.
namespace Rhino.Display
{
  /// <summary>
  /// RhinoCommon's own enum lacks these aliases.
  /// </summary>
  public enum ViewportType
  {
    StandardModelingViewport = 0,
    PageViewMainViewport = 1,
    DetailViewport = 2,
    Model = StandardModelingViewport,
    Standard = StandardModelingViewport,
    StandardViewport = StandardModelingViewport,
    Page = PageViewMainViewport,
    Detail = DetailViewport
  }
}
