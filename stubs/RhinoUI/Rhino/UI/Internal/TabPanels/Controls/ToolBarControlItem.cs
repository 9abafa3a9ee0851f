// Stand-in for the host's toolbar button control: a drawable item whose icon picture is made once and kept until cleared.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class ToolBarControlItem : Eto.Forms.Drawable
  {
    Eto.Drawing.Image m_icon;

    /// <summary>The SVG text of the button's icon.</summary>
    public string Svg { get; set; }
    public int IconSize { get; set; } = 24;

    /// <summary>The icon picture, made from the SVG on first use and kept.</summary>
    public Eto.Drawing.Image Icon => m_icon ?? (m_icon = ImageResources.CreateEtoBitmap(Svg, IconSize, IconSize));

    /// <summary>Drops the kept picture, so the next drawing makes it anew.</summary>
    public void ClearIconCache()
    {
      m_icon?.Dispose();
      m_icon = null;
    }
  }
}
