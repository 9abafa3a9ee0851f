// Stand-in for an entry of the host's menu bar: its text, and its items, or a separator.
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels
{
  public class MenuCreation
  {
    public MenuCreation(string menuString) { MenuString = menuString; }
    public string MenuString { get; }
    public bool IsSeporator { get; set; }
    public List<MenuCreation> MenuItems { get; } = new List<MenuCreation>();
    /// <summary>A menu the item opens that is held elsewhere; null when its items are its own.</summary>
    public MenuCreation SubMenu { get; set; }
  }
}
