// Stand-in for the host's base panel of command dialog contents (padded to the host's dialog layout).
namespace Rhino.UI.Controls
{
  public class RhinoDialogPanel : Eto.Forms.Panel
  {
    public RhinoDialogPanel()
    {
      Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Dialog);
    }
  }
}
