// Stand-in for the host's detailed mesh settings dialog: the document's current meshing parameters on the mesh
// settings page; OK makes the edited ones the document's custom meshing parameters.
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.UI.Internal.MeshingUI;

namespace Rhino.UI.DialogPanels
{
  public class DetailedMeshPropertiesDialog : Forms.CommandDialog
  {
    public DetailedMeshPropertiesDialog(RhinoDoc doc)
    {
      Title = "Polygon Mesh Detailed Options";
      Page = new MeshSettingsPage(new MeshSettingsViewModel(doc.RuntimeSerialNumber, PageStyle.Document, doc.GetCurrentMeshingParameters(), 0, 0));
      Content = Page;
      Closed += (s, e) =>
      {
        if (Result != Result.Success) return;
        doc.SetCustomMeshingParameters(Page.ViewModel.MeshingParameters);
        doc.MeshingParameterStyle = MeshingParameterStyle.Custom;
      };
    }

    /// <summary>The page editing the parameters.</summary>
    public MeshSettingsPage Page { get; }
  }
}
