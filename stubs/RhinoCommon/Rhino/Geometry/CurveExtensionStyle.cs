// Stand-in for the host's kind of curve extension.
namespace Rhino.Geometry
{
  public enum CurveExtensionStyle
  {
    Line = 0,
    Arc = 1,
    Smooth = 2
  }
}
