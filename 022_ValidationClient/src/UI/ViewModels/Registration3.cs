/*
 * Third registration step, also titled About You: it shows Registration3View, saves the
 * registration model on Next before the base handling runs, and leads to ValidateWithServer, the
 * same next step that ReadyToValidate uses.
 */
using Eto.Forms;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.Views;

namespace ValidationClient.UI.ViewModels
{
  class Registration3 : BaseValidationStep
  {
    public Registration3(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = Localization.LocalizeString("About You", 42);
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    public override bool OnNextButtonClicked()
    {
      UiModel.Registration.Save();
      return base.OnNextButtonClicked();
    }
    public override Control GetMainContent()
    {
      return new Registration3View(this);
    }

    public override BaseValidationStep GetNextStep()
    {
      return new ValidateWithServer(UiModel);
    }
  }
}
