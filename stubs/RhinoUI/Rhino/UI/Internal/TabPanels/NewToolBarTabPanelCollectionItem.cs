// Stand-in for the host's toolbar tab of a container; here only its note to the toolbar developers.
namespace Rhino.UI.Internal.TabPanels
{
  public static class NewToolBarTabPanelCollectionItem
  {
    /// <summary>Tells the toolbar developers that an old path was taken: written to the command line.</summary>
    public static void InformCallum(string message) { RhinoApp.WriteLine(message); }
  }
}
