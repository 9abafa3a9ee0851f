// Stand-in for the host's table layout of dock panels.
namespace Rhino.UI.Controls
{
  public class RhinoPanelTableLayout : Eto.Forms.TableLayout
  {
    public RhinoPanelTableLayout() { Spacing = new Eto.Drawing.Size(4, 4); Padding = new Eto.Drawing.Padding(4); }
  }
}
