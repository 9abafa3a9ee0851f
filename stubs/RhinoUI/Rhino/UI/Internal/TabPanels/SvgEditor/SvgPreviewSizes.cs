// Stand-in for the host's icon (SVG) editor preview sizes.
using System;

namespace Rhino.UI.Internal.TabPanels.SvgEditor
{
  [Flags]
  public enum SvgPreviewSizes { None = 0, Small = 1, Medium = 2, Large = 4, AutoHeight = 8, AutoWidth = 16 }
}
