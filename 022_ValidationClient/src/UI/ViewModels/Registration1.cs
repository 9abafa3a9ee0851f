/*
 * First registration step: it shows Registration1View, and on Next it copies the entered name and
 * organization into the license data and saves the registration. A link skips registration and
 * goes straight to ReadyToValidate.
 */
using Eto.Forms;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.Views;

namespace ValidationClient.UI.ViewModels
{
  class Registration1 : BaseValidationStep
  {
    public Registration1(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = string.Format(Localization.LocalizeString("Validate Your {0} License", 35), uiModel.ZooClientParameters.ProductTitle);
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
      LinkText = Localization.LocalizeString("Skip Registration", 38);
    }

    public override void OnShown()
    {
      // Showing the step again clears any earlier skip, so coming back here re-enables
      // registration.
      UiModel.SkipRegistration = false;
      base.OnShown();
    }

    public override void OnLinkClicked()
    {
      UiModel.SkipRegistration = true;
      Controller.Push(new ReadyToValidate(UiModel));
    }

    public override bool OnNextButtonClicked()
    {
      // Input is checked only when the current content is this step's view; a failed check returns
      // false and nothing is copied or saved.
      if (Controller.MainContent is Registration1View view)
      {
        if (view.Validate())
        {
          UiModel.License.Data.RegisteredOwner = UiModel.Registration.Name;
          UiModel.License.Data.RegisteredOrganization = UiModel.Registration.Organization;
          UiModel.Registration.Save();
          return true;
        }
        return false;
      }
      return base.OnNextButtonClicked();
    }
    public override Control GetMainContent()
    {
      return new Registration1View(this);
    }

    public override BaseValidationStep GetNextStep()
    {
      return new Registration2(UiModel);
    }
  }
}
