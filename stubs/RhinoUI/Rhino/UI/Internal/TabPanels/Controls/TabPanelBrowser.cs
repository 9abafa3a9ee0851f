// Stand-in for the host's container browser: the containers dialog for the active document.
namespace Rhino.UI.Internal.TabPanels.Controls
{
  public static class TabPanelBrowser
  {
    public static Rhino.Commands.Result Browse() { return ContainersDialog.Show(RhinoDoc.ActiveDoc, null); }
  }
}
