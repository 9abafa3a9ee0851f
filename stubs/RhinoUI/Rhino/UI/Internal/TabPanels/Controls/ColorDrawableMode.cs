// Stand-in for the host's colour swatch modes.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public enum ColorDrawableMode
  {
    Color = 0,
    ColorWithAlpha = 1
  }
}
