using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// First step for a standalone licence whose email is not known yet: says what validation is,
  /// then asks for the email and goes on online, or offline when internet access is off.
  /// </summary>
  class Welcome : BaseValidationStep
  {
    public Welcome(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = string.Format(LocalizeString("Validate Your {0} License"), uiModel.ZooClientParameters.ProductTitle);
      Text = LocalizeString("Your license needs to be validated. This takes a minute and needs the email address your license is registered to.");
      NextButtonText = DefaultNextButtonText;
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_readyToValidatePng, new Size(64, 64)) };
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override BaseValidationStep GetNextStep()
    {
      var next = RhinoApp.IsInternetAccessAllowed ? (BaseValidationStep)new ConnectToServer(UiModel) : new ValidateManually(UiModel);
      return new EnterEmail(UiModel, next);
    }
  }
}
