// Stand-in for the host's icon button that shows its tooltip (the icons are blank placeholder images).
namespace Rhino.UI.Controls
{
  public class ImageToolTipButton : ImageButton
  {
    public ImageToolTipButton(string resourceId, string toolTip) : base(resourceId, null, toolTip) { }
    public ImageToolTipButton(string resourceId, string disabledResourceId = null, string tooltip = null) : base(resourceId, disabledResourceId, tooltip) { }
  }
}
