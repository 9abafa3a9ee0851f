/*
 * Final wizard step for a licence already on this computer: it shows a found-licence icon beside
 * heading text and offers Back and Finish, and its Next handler records the Standalone result
 * before closing the controller.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Last step when the licence needs no change: this computer holds it already. Finish closes the
  /// wizard with the standalone result.
  /// </summary>
  class CompleteStep : BaseValidationStep
  {
    public CompleteStep(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Complete");
      Text = LocalizeString("Your license is already on this computer and ready to use.");
      NextButtonText = LocalizeString("Finish");
      BackButtonText = DefaultBackButtonText;
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_licenseFoundPng, new Size(64, 64)) };
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      // An empty row that takes all spare height, so the icon and message stay at the top.
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override bool OnNextButtonClicked()
    {
      // The result is set before Close so whatever reads it after the wizard closes sees
      // Standalone, not Undefined.
      UiModel.Result = LicenseUiModelResult.Standalone;
      Controller.Close();
      return true;
    }
  }
}
