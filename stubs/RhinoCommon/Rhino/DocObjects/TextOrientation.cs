// Stand-in for the host's text orientations.
namespace Rhino.DocObjects
{
  public enum TextOrientation
  {
    InPlane = 0,
    InView = 1,
    /// <summary>The later name of InView.</summary>
    ViewOrient = InView
  }
}
