// Stand-in for the host's icon (SVG) editor features that can be switched on.
using System;

namespace Rhino.UI.Internal.TabPanels.SvgEditor
{
  [Flags]
  public enum SvgEditorFeatures
  {
    None = 0,
    Stable = 1,
    Snapping = 2,
    History = 4,
    Dimensions = 8,
    /// <summary>Not a feature: opens the editor.</summary>
    OpenEditor = -1,
  }
}
