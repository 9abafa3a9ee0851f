// Stand-in for the host's tab of a tab strip: its text, tool-tip and image.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class BaseTabControlItem
  {
    public string Text { get; set; }
    public string ToolTip { get; set; }
    public Eto.Drawing.Image Image { get; set; }
    /// <summary>The strip the tab was added to.</summary>
    public BaseTabControl Owner { get; internal set; }
  }
}
