// Stand-in for the host's table layout of property pages.
namespace Rhino.UI.Controls
{
  public class RhinoPropertiesPageTableLayout : Eto.Forms.TableLayout
  {
    public RhinoPropertiesPageTableLayout() { Spacing = new Eto.Drawing.Size(4, 4); Padding = new Eto.Drawing.Padding(8); }
  }
}
