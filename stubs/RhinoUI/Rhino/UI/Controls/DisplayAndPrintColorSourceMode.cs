// Stand-in for the host's sources of a display or print colour: by layer, by object, the viewport's, none, or a colour.
namespace Rhino.UI.Controls
{
  public enum DisplayAndPrintColorSourceMode
  {
    ByLayer,
    ByObject,
    Viewport,
    None,
    Color
  }
}
