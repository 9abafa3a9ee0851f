// Stand-in for the host's stack layout of dock panels.
namespace Rhino.UI.Controls
{
  public class RhinoPanelStackLayout : Eto.Forms.StackLayout
  {
    public RhinoPanelStackLayout(Eto.Forms.Orientation orientation) { Orientation = orientation; Spacing = 4; Padding = new Eto.Drawing.Padding(4); HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch; }
  }
}
