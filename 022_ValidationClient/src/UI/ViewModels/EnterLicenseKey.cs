using Eto.Forms;
using ValidationClient.UI.Models;
using ValidationClient.UI.Views;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step where the user types a licence key; its view checks the key with the product's own check.
  /// Next goes on to validation: online, or offline when the user chose that.
  /// </summary>
  class EnterLicenseKey : BaseValidationStep
  {
    public EnterLicenseKey(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Enter License Key");
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    public override Control GetMainContent() => new EnterLicenseKeyView(this);

    public override bool OnNextButtonClicked()
    {
      return Controller.MainContent is EnterLicenseKeyView view && view.Validate();
    }

    public override BaseValidationStep GetNextStep()
    {
      return UiModel.ValidateOffline ? (BaseValidationStep)new ValidateManually(UiModel) : new ConnectToServer(UiModel);
    }
  }
}
