// Stand-in for the host's handler of Eto's colour dialog: an Eto ColorDialog shown on a platform
// this handler is registered with opens the host's RhinoColorDialog.
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class RhinoColorDialogHandler : Eto.WidgetHandler<ColorDialog>, ColorDialog.IHandler, ColorListDialog.IHandler
  {
    public Eto.Drawing.Color Color { get; set; }
    public bool AllowAlpha { get; set; }
    public bool SupportsAllowAlpha => false;

    public DialogResult ShowDialog(Window parent)
    {
      var dialog = new RhinoColorDialog { Color = Color };
      if (!dialog.ShowModal(parent)) return DialogResult.Cancel;
      Color = dialog.Color;
      ((ColorDialog.ICallback)((Eto.ICallbackSource)Widget).Callback).OnColorChanged(Widget, System.EventArgs.Empty);
      return DialogResult.Ok;
    }
  }
}
