// Stand-in for a toolbar group as the host's public toolbar file API gives it: a group of the loaded file, with its text.
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.RuiIo
{
  public class RuiToolBarGroup
  {
    internal RuiToolBarGroup(Internal.TabPanels.IO.Structures.RuiToolBarGroup group) { Group = group; }
    /// <summary>The file's group.</summary>
    internal Internal.TabPanels.IO.Structures.RuiToolBarGroup Group { get; }
    public LocalizedText Text => Group.Name;
  }
}
