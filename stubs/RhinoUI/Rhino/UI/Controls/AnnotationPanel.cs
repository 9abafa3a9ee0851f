// Stand-in for the host's annotation panel helpers: the toggle button images and the font list's item formatting.
using System.Collections.Generic;

namespace Rhino.UI.Controls
{
  public static class AnnotationPanel
  {
    static readonly Dictionary<ToggleButtonType, Eto.Drawing.Image> g_images = new Dictionary<ToggleButtonType, Eto.Drawing.Image>();

    /// <summary>The image of a toggle button: a blank placeholder per kind (the host's icons are not here).</summary>
    public static Eto.Drawing.Image GetImage(ToggleButtonType type)
    {
      if (!g_images.TryGetValue(type, out var image))
        g_images[type] = image = new Eto.Drawing.Bitmap(16, 16, Eto.Drawing.PixelFormat.Format32bppRgba);
      return image;
    }

    /// <summary>Shows each font of a font list in its own family.</summary>
    public static void FormatFontDropDownItems(Eto.Forms.DropDownFormatEventArgs e, Eto.Forms.DropDown dropDown)
    {
      var name = (e.Item as DocObjects.FontQuartet)?.QuartetName ?? (e.Item as DocObjects.Font)?.QuartetName;
      if (!string.IsNullOrEmpty(name) && e.Font != null)
        e.Font = new Eto.Drawing.Font(name, e.Font.Size);
    }
  }
}
