// Stand-in for the host's mesh settings page: the density and minimum edge length of its view model.
using Eto.Forms;

namespace Rhino.UI.Internal.MeshingUI
{
  public class MeshSettingsPage : Panel
  {
    public MeshSettingsPage(MeshSettingsViewModel viewModel)
    {
      ViewModel = viewModel;
      DataContext = viewModel;
      var density = new NumericStepper { MinValue = 0, MaxValue = 1, DecimalPlaces = 2, Increment = 0.05 };
      density.ValueBinding.BindDataContext((MeshSettingsViewModel m) => m.Density);
      var minimumEdge = new NumericStepper { MinValue = 0, DecimalPlaces = 4 };
      minimumEdge.ValueBinding.BindDataContext((MeshSettingsViewModel m) => m.MinimumEdgeLength);
      Content = new TableLayout
      {
        Spacing = new Eto.Drawing.Size(6, 6),
        Rows = { new TableRow(new Label { Text = "Density" }, density), new TableRow(new Label { Text = "Minimum edge length" }, minimumEdge) }
      };
    }
    public MeshSettingsViewModel ViewModel { get; }
  }
}
