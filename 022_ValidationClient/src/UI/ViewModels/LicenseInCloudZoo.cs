/*
 * Builds the screen shown when validation fails because the entered license key is already held in
 * an account. The heading wording depends on whether the error response says the key is in the
 * user's own account or in someone else's. When the model's capabilities include the eol flag, a
 * bullet list adds actions to sign in, to open a web page that shares the license or converts it
 * to standalone, or to go back and enter another key.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.ApplicationSettings;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.UI;
using System.Web;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;

namespace ValidationClient.UI.ViewModels
{
  class LicenseInCloudZoo : ValidationFailedViewModelBase
  {
    public LicenseInCloudZoo(LicenseUiModel uiModel, ValidationErrorResponse errorResponse)
      : base(uiModel, errorResponse)
    {
    }

    public override Control GetMainContent()
    {
      var layout = new StackLayout { Spacing = 10, HorizontalContentAlignment = HorizontalAlignment.Stretch };

      // Without capability flags the method returns null rather than a partial layout, so the step
      // shows no main content.
      var caps = UiModel?.ZooClientParameters?.Capabilities;
      if (!caps.HasValue)
        return null;

      if (ErrorResponse.email_has_license_in_cloud_zoo)
        layout.Items.Add(new Label
        {
          Font = Fonts.BoldHeadingFont.ToEto(),
          Text = Localization.LocalizeString("The license key you entered is already in your Rhino Account.", 17)
        });
      else
        layout.Items.Add(new Label
        {
          Font = Fonts.BoldHeadingFont.ToEto(),
          Text = Localization.LocalizeString("The license key you entered is already in use in a Rhino Account.", 17)
        });


      if (0 != (caps & LicenseCapabilities.eol))
      {
        var options = CreateBulletListLayout();

        // For the user's own account the address comes from the stored registration; otherwise
        // only the hint from the error response is available. Both items use the same click
        // handler.
        if (ErrorResponse.email_has_license_in_cloud_zoo)
          options.AddItem(string.Format(Localization.LocalizeString("Login as {0} to use Rhino now", 16), UiModel.Registration?.EmailAddress), OnLoginAsSomeoneElseClicked);
        else
          options.AddItem(string.Format(Localization.LocalizeString("Login as {0} to use Rhino now", 36), ErrorResponse.existing_email_hint), OnLoginAsSomeoneElseClicked);

        // Both web items pass the existing device name, device hint, email hint and serial number
        // as query values.
        options.AddItem(Localization.LocalizeString("Share this license with a team of people...", 61), $"https://www.vendor.example/6/validation/cloud-zoo-share-with-team?device={ErrorResponse.existing_device_name}&device_hint={ErrorResponse.existing_device_hint}&email_hint={ErrorResponse.existing_email_hint}&sn={UiModel.License?.SerialNo}");
        options.AddItem(Localization.LocalizeString("Disable sharing and use this license only on this computer...", 72), $"https://www.vendor.example/6/validation/cloud-zoo-to-standalone?device={ErrorResponse.existing_device_name}&device_hint={ErrorResponse.existing_device_hint}&email_hint={ErrorResponse.existing_email_hint}&sn={UiModel.License?.SerialNo}");

        options.AddItem(Localization.LocalizeString("Enter a different license key", 40), (sender, e) => { Controller.Push(new EnterLicenseKey(UiModel)); });

        layout.Items.Add(options);
      }

      return layout;
    }
  }
}
