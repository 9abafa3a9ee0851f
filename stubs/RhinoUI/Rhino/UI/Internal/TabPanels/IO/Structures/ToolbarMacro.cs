// Stand-in for a macro of a toolbar file: the script a button or menu item runs, with its texts.
using System;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class ToolbarMacro
  {
    public ToolbarMacro(Guid id) { Id = id; }
    public Guid Id { get; }
    public string Script { get; set; } = string.Empty;
    public LocalizedText TooltipText { get; set; } = new LocalizedText(null);
    public LocalizedText MenuText { get; set; } = new LocalizedText(null);
    public string GetMenuText() { return MenuText.GetText(); }
    /// <summary>No script and no text.</summary>
    public bool IsEmpty() { return string.IsNullOrWhiteSpace(Script) && string.IsNullOrEmpty(TooltipText.GetText()) && string.IsNullOrEmpty(MenuText.GetText()); }
  }
}
