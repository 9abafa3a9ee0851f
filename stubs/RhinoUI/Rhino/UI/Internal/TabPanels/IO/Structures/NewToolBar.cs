// Stand-in for a toolbar of a toolbar file: its name and items.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class NewToolBar
  {
    /// <summary>The toolbar the host fills with the most recently used buttons.</summary>
    public static readonly Guid MostRecentlyUsedId = new Guid("6E5A3C7B-1A0F-4E3B-9C1F-2D7E5B8A4F10");
    public NewToolBar(Guid id) { Id = id; }
    public Guid Id { get; }
    public LocalizedText Name { get; set; } = new LocalizedText(null);
    public List<ToolbarItem> Items { get; } = new List<ToolbarItem>();
  }
}
