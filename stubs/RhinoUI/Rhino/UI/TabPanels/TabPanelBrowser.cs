// Stand-in for the host's public container browser: the containers dialog for the active document, over the given owner.
namespace Rhino.UI.TabPanels
{
  public static class TabPanelBrowser
  {
    public static Rhino.Commands.Result Browse(Eto.Forms.Window owner) { return Internal.TabPanels.Controls.ContainersDialog.Show(RhinoDoc.ActiveDoc, owner); }
  }
}
