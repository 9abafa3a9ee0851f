// Stand-in for a toolbar group of a toolbar file: toolbars shown together in one container, and whether it shows.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class RuiToolBarGroup
  {
    public RuiToolBarGroup(Guid id) { Id = id; }
    public Guid Id { get; }
    public LocalizedText Name { get; set; } = new LocalizedText(null);
    public bool Visible { get; set; }
    public List<NewToolBar> ToolBars { get; } = new List<NewToolBar>();
  }
}
