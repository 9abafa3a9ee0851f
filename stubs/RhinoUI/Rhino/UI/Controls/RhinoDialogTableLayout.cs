// Stand-in for the host's dialog table layout: a table with the dialog padding and spacing.
namespace Rhino.UI.Controls
{
  public class RhinoDialogTableLayout : RhinoTableLayout
  {
    public RhinoDialogTableLayout() : this(true) { }
    /// <summary>A table with the dialog padding; this stand-in makes no rows of its own and draws nothing, so the flags change nothing.</summary>
    public RhinoDialogTableLayout(bool createDefaultRows = true, bool rectangular = true) : this(true) { }
    public RhinoDialogTableLayout(bool padding)
    {
      Padding = padding ? RhinoLayout.Padding(RhinoLayout.PaddingType.Dialog) : new Eto.Drawing.Padding(0);
      Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Default);
    }
  }
}
