// Stand-in for the host's icon (SVG) editor snapping kinds.
using System;

namespace Rhino.UI.Internal.TabPanels.SvgEditor
{
  [Flags]
  public enum SvgSnappingStatus { None = 0, Minor = 1, Official = 2, External = 4 }
}
