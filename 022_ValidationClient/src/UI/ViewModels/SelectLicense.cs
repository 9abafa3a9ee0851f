using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels.CommandHelpers;
using ValidationClient.UI.Views;
using Eto.Forms;
using ValidationClient.UI;
using Rhino.UI;
using Rhino.Resources;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Page asking the user to choose a license type; Next finishes the wizard with a CloudZoo
  /// result.
  /// </summary>
  class SelectLicense : BaseValidationStep
  {
    public SelectLicense(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = string.Format(Localization.LocalizeString("{0} Needs a License", 149), uiModel.ZooClientParameters.ProductTitle);

      if (uiModel.ShowRemoveLicenseButton)
        LinkText = Localization.LocalizeString("Remove License", 38);
    }

    public override bool OnNextButtonClicked()
    {
      UiModel.Result = LicenseUiModelResult.CloudZoo;
      Controller.Close();
      // Returning false stops the base navigation, since the wizard is already closed.
      return false;
    }

    public override void OnLinkClicked()
    {
      // LoginAndRemove does not make sense anymore since we can't reliably detect if
      // a Zoo login session is active or not. This should not have a negative impact as adding a new license
      // is only possible in the UI for a standalone license
      UiModel.SkipRegistration = true;
      // Removal also skips registration, and the wizard closes instead of showing more pages.
      UiModel.Result = LicenseUiModelResult.StandaloneRemoveValidation;
      Controller.Close();
    }

    public override Control GetMainContent()
    {
      return new SelectLicenseTypeView(this);
    }
  }
}
