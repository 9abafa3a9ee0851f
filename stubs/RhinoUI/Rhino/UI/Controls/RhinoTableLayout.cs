// Stand-in for the host's table layout with its standard spacing.
namespace Rhino.UI.Controls
{
  public class RhinoTableLayout : Eto.Forms.TableLayout
  {
    public RhinoTableLayout() { Spacing = new Eto.Drawing.Size(4, 4); }
    public RhinoTableLayout(params Eto.Forms.TableRow[] rows) : base(rows) { Spacing = new Eto.Drawing.Size(4, 4); }
    public RhinoTableLayout(RhinoLayout.PaddingType padding) : this(padding, RhinoLayout.SpacingType.Default) { }
    public RhinoTableLayout(RhinoLayout.PaddingType padding, RhinoLayout.SpacingType spacing)
    {
      Padding = RhinoLayout.Padding(padding);
      Spacing = RhinoLayout.Spacing(spacing);
    }
  }
}
