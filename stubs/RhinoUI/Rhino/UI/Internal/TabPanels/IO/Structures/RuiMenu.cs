// Stand-in for a menu of a toolbar file: its name and the macros of its items.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class RuiMenu
  {
    public RuiMenu(Guid id) { Id = id; }
    public Guid Id { get; }
    public LocalizedText Name { get; set; } = new LocalizedText(null);
    public List<ToolbarMacro> Items { get; } = new List<ToolbarMacro>();
  }
}
