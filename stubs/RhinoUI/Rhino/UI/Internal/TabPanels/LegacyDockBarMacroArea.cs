// Stand-in for the host's dock bar placements as its macros name them.
namespace Rhino.UI.Internal.TabPanels
{
  public enum LegacyDockBarMacroArea
  {
    Left = 0,
    Top = 1,
    Right = 2,
    Bottom = 3,
    Floating = 4,
  }
}
