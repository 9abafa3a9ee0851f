/*
 * Shows a wait page whose OnShown returns at once unless the license is standalone. For a
 * standalone license with an empty product GUID it shows an error dialog. Any exception calls
 * Close and then Pop on the controller.
 */
using Rhino.UI;
using System;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.ViewModels
{
  class DiscoveryLicenseRemoveLicense : BaseValidationStep
  {
    public DiscoveryLicenseRemoveLicense(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Invalidating your license.");
      Text = LocalizeString("Please wait...");
    }

    public override void OnShown()
    {
      try
      {
        if (!UiModel.License.IsStandalone())
          return;

        if (UiModel?.ZooClientParameters.ProductGuid == Guid.Empty)
        {
          Dialogs.ShowMessage(null, LocalizeString("There was no license found."), LocalizeString("Remove license"),
            ShowMessageButton.OK, ShowMessageIcon.Error);
        }
      }
      catch
      {
        Controller.Close();
        Controller.Pop();
      }
    }
  }
}
