// Stand-in for one tab of a host container: a panel (or a toolbar).
using System;

namespace Rhino.UI.Internal.TabPanels
{
  public class TabPanelCollectionItem
  {
    internal TabPanelCollectionItem(Guid id, string text, bool isToolBar) { Id = id; LocalizedText = text; IsToolBar = isToolBar; }
    public Guid Id { get; }
    public string LocalizedText { get; }
    public bool IsToolBar { get; }
  }
}
