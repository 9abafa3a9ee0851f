/*
 * Confirmation step shown before contacting the server: it puts an icon beside a heading prompt,
 * and continuing leads to ValidateWithServer.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  class ReadyToValidate : BaseValidationStep
  {
    public ReadyToValidate(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = Localization.LocalizeString("Ready to Validate", 45);
      Text = Localization.LocalizeString("Click continue to validate now.", 46);

      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    public override Control GetMainContent()
    {
      // The icon is requested at 64 by 64; the label beside it takes the remaining width because
      // its cell scales.
      var image = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_readyToValidatePng, new Size(64, 64)),
      };

      var label = new Label
      {
        Font = Fonts.HeadingFont.ToEto(),
        Text = Text ?? "",
        Wrap = WrapMode.Word,
        VerticalAlignment = VerticalAlignment.Top,
      };

      // Padding is left 30, top 60, right 0, bottom 10, which pushes the icon and prompt down from
      // the top edge.
      var internalLayout = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(30, 60, 0, 10),
        Rows =
        {
          new TableRow(new TableCell(image), new TableCell(label, true))
          {  ScaleHeight = true },
        }
      };

      // The empty label in a height-scaling second row takes up spare vertical space, so the
      // padded block stays at the top.
      var layout = new TableLayout
      {
        Spacing = new Size(8, 8),
        Rows =
        {
          new TableRow(new TableCell(internalLayout)),
          new TableRow(new TableCell(new Label()))
          {  ScaleHeight = true },
        }
      };

      return layout;
    }

    public override BaseValidationStep GetNextStep()
    {
      return new ValidateWithServer(UiModel);
    }
  }
}
