// Stand-in for the icon table of a loaded toolbar file: the file keeps each icon with its button, so the table is
// read from the buttons, each icon under the id of the button that holds it.
using System;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels
{
  public class ToolBarFileIcons
  {
    readonly RuiFile m_file;
    public ToolBarFileIcons(RuiFile file) { m_file = file; }

    /// <summary>Calls the action with each icon of the file and the key it is stored under.</summary>
    public void Iterate(Action<Guid, ToolbarIcon> action)
    {
      foreach (var toolbar in m_file.Toolbars)
        foreach (var item in toolbar.Items)
          if (item.Icon != null)
            action(item.Id, item.Icon);
    }
  }
}
