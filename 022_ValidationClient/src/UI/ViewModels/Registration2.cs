/*
 * Second registration step, titled About You: it shows Registration2View, saves the registration
 * model each time Next is clicked before the base handling runs, and leads to Registration3.
 */
using Eto.Forms;
using ValidationClient.UI.Views;
using Rhino.UI;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  class Registration2 : BaseValidationStep
  {
    public Registration2(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = Localization.LocalizeString("About You", 39);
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
      return new Registration2View(this);
    }

    /// <summary>
    /// The chain runs Registration1, Registration2, Registration3, then ValidateWithServer.
    /// </summary>
    public override BaseValidationStep GetNextStep()
    {
      return new Registration3(UiModel);
    }
  }
}
