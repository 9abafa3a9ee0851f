// Stand-in for the host's menu bar: built from the menus of the default toolbar file.
using System.Linq;
using Rhino.UI.Internal.RuiIo;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanels
{
  public static class RhinoMenus
  {
    /// <summary>The menu bar: a menu per menu of the default toolbar file, an item per macro; false (and an empty bar)
    /// when that file is not loaded.</summary>
    public static bool GetRhinoMainMenus(out MenuCreation menu)
    {
      if (!RuiCache.GlobalInstance.TryGetRuiFile(RuiDefaultRui.Id, out var file))
      {
        menu = new MenuCreation(string.Empty);
        return false;
      }
      menu = new MenuCreation(file.Name.GetText());
      foreach (var m in file.Menus)
      {
        var entry = new MenuCreation(m.Name.GetText());
        entry.MenuItems.AddRange(m.Items.Select(i => new MenuCreation(string.IsNullOrEmpty(i.GetMenuText()) ? i.Script : i.GetMenuText())));
        menu.MenuItems.Add(entry);
      }
      return true;
    }
  }
}
