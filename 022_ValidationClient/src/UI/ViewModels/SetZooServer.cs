/*
 * A two-option radio list and a host box write straight into UiModel as the user changes them, so
 * the model already holds the choice when Next runs. Next hands the check to a new
 * DiscoveryFoundZooServer built on the same model. Only if that check passes does it close the
 * wizard with ZooManualDetect.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.ViewModels;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step where the user chooses the LAN Zoo server: found automatically, or typed by name. Next
  /// checks the server with the Zoo server step's own check and closes the wizard with
  /// ZooManualDetect.
  /// </summary>
  class SetZooServer : BaseValidationStep
  {
    public SetZooServer(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("LAN Zoo Server");
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_zooPng, new Size(64, 64)) };
      var label = new Label { Text = LocalizeString("Get your license from a LAN Zoo server:"), Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto() };
      // Index 0 is Autodetect and index 1 is Manual; the initial selection and the handler below
      // both rely on that order.
      var methods = new RadioButtonList
      {
        Orientation = Orientation.Vertical,
        Items = { LocalizeString("Find the Zoo server automatically"), LocalizeString("Use this Zoo server:") },
        SelectedIndex = UiModel.ZooDetectionMethod == ZooDetectionMethod.Manual ? 1 : 0,
      };
      // The host box starts with the saved name and is editable only while the manual option is
      // selected.
      var host = new TextBox { Text = UiModel.ZooServerName ?? string.Empty, Enabled = methods.SelectedIndex == 1 };
      methods.SelectedIndexChanged += (sender, args) =>
      {
        UiModel.ZooDetectionMethod = methods.SelectedIndex == 1 ? ZooDetectionMethod.Manual : ZooDetectionMethod.Autodetect;
        host.Enabled = methods.SelectedIndex == 1;
      };
      // The name is pushed on every change rather than on Next, since the check reads it from
      // UiModel.
      host.TextChanged += (sender, args) => UiModel.ZooServerName = host.Text;

      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      layout.Rows.Add(new TableRow(new TableCell(new Label()), new TableCell(methods, true)));
      layout.Rows.Add(new TableRow(new TableCell(new Label()), new TableCell(host, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override bool OnNextButtonClicked()
    {
      // False leaves the wizard on this step with the result unchanged.
      if (!new DiscoveryFoundZooServer(UiModel).ValidateZooServerInfo())
        return false;
      UiModel.Result = LicenseUiModelResult.ZooManualDetect;
      Controller.Close();
      return true;
    }
  }
}
