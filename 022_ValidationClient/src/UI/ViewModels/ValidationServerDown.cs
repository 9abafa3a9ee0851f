/*
 * Builds the wizard page shown when the computer is online but the licence server gives no answer:
 * an error icon beside the message, and a Try again button that leads back into licence discovery.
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
  /// Step shown when this computer is online but the licensing service does not answer: the service
  /// is down. Try again runs license discovery again.
  /// </summary>
  class ValidationServerDown : BaseValidationStep
  {
    public ValidationServerDown(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("License Server Down");
      Text = LocalizeString("Your computer is online, but our license server is not answering. Please try again in a few minutes.");
      NextButtonText = LocalizeString("Try again");
      // With Back text set, the wizard shows a Back button on this page; it hides Back whenever
      // the text is empty.
      BackButtonText = DefaultBackButtonText;
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_errorIconPng, new Size(64, 64)) };
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      // This empty row takes all the spare height, so the icon and the message stay at the top.
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override BaseValidationStep GetNextStep() => new ValidationClient.ViewModels.DiscoveryValidateLicense(UiModel, false);
  }
}
