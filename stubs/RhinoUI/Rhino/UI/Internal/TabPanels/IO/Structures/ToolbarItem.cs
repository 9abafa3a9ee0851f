// Stand-in for an item of a toolbar: a button (left and right click macros, icon, link) or a separator.
using System;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class ToolbarItem
  {
    public ToolbarItem(Guid id) { Id = id; }
    public Guid Id { get; }
    public bool Separator { get; set; }
    /// <summary>The button's own text; empty to show the left macro's.</summary>
    public string Text { get; set; } = string.Empty;
    public ToolbarMacro Left { get; set; }
    public ToolbarMacro Right { get; set; }
    public ToolbarIcon Icon { get; set; }
    public ToolbarLink Link { get; set; } = new ToolbarLink(null, Guid.Empty);
    public bool IsSeparator() { return Separator; }
    /// <summary>The item's text, else the left macro's menu text, else its tooltip.</summary>
    public string GetButtonText()
    {
      if (!string.IsNullOrEmpty(Text))
        return Text;
      if (Left == null)
        return string.Empty;
      var text = Left.GetMenuText();
      return string.IsNullOrEmpty(text) ? Left.TooltipText.GetText() : text;
    }
  }
}
