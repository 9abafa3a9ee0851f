// Stand-in for the host's icon (SVG) editor modes.
namespace Rhino.UI.Internal.TabPanels.SvgEditor
{
  public enum SvgModes { View, Edit }
}
