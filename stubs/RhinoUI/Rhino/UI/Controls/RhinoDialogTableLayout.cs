// Stand-in for the host's dialog table layout: a table with the dialog padding and spacing.
namespace Rhino.UI.Controls
{
  public class RhinoDialogTableLayout : RhinoTableLayout
  {
    public RhinoDialogTableLayout() : this(true) { }
    public RhinoDialogTableLayout(bool padding)
    {
      Padding = padding ? RhinoLayout.Padding(RhinoLayout.PaddingType.Dialog) : new Eto.Drawing.Padding(0);
      Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Default);
    }
  }
}
