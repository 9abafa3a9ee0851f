// Stand-in for a toolbar button's icon: the PNG images a toolbar file holds for light and dark colours.
using System;
using System.IO;

namespace Rhino.UI.Internal.TabPanels.IO.Structures
{
  public class ToolbarIcon
  {
    public ToolbarIcon(byte[] light, byte[] dark) { Light = light; Dark = dark; }
    public ToolbarIcon(byte[] light, byte[] dark, Guid id) : this(light, dark) { Id = id; }
    /// <summary>The icon's own id, as the file stores it with the icon; empty when the file gives none.</summary>
    public Guid Id { get; }
    public byte[] Light { get; }
    /// <summary>The dark-mode image; null when the file holds only the light one.</summary>
    public byte[] Dark { get; }
    /// <summary>The icon for the colour mode (dark falls back to light); the stand-in keeps the stored size.</summary>
    public Eto.Drawing.Icon GetIcon(int size, bool dark)
    {
      var bytes = dark && Dark != null ? Dark : Light;
      if (bytes == null || bytes.Length == 0)
        return null;
      return new Eto.Drawing.Icon(1f, new Eto.Drawing.Bitmap(new MemoryStream(bytes)));
    }
  }
}
