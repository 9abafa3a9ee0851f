// Stand-in for the host's icon button (the icon is a blank placeholder image).
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class ImageButton : Button
  {
    public ImageButton() { }
    public ImageButton(string resourceId, string toolTip) : this(resourceId, null, toolTip) { }
    public ImageButton(string resourceId, string disabledResourceId, string toolTip)
    {
      ResourceId = resourceId;
      ToolTip = toolTip;
      Image = Resources.Assets.Rhino.Eto.Icons.TryGet(resourceId, new Eto.Drawing.Size(16, 16));
    }
    public string ResourceId { get; set; }
    /// <summary>Whether the icon is drawn with the host's overlay badge (nothing is drawn here).</summary>
    public bool UseOverlayIcon { get; set; }
    /// <summary>Whether the button takes the keyboard focus when tabbed to or clicked.</summary>
    public bool CanFocus { get; set; } = true;
  }
}
