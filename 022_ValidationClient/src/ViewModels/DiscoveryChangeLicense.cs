/*
 * Step offering ways to change the current license: remove it or log out, log in, use a LAN Zoo,
 * enter a key, or float a standalone license between computers. The constructor marks the shared
 * LicenseUiModel as being in change-license mode. GetMainContent picks which buttons appear and
 * the remove caption from the kind of ExistingLicense. Each button either writes a result to
 * UiModel and closes the controller, or pushes another step. The Next button is labelled Cancel
 * and leaves change mode.
 */
using System;

using Eto.Drawing;
using Eto.Forms;

using Rhino.Resources.Assets;
using Rhino.Resources;
using Rhino.UI;
using Rhino.Runtime;

using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Models;

using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;

// ReSharper disable once CheckNamespace
namespace ValidationClient.ViewModels
{
  class DiscoveryChangeLicense : BaseValidationStep
  {
    public DiscoveryChangeLicense(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public DiscoveryChangeLicense(LicenseUiModel uiModel) : base(uiModel)
    {
      UiModel.ChangeLicenseShown = true;
      UiModel.ChangeLicense = true;

      ShowDiscoveryModeOptions = true;
      AgreesToEula = true;
      Title = Localization.LocalizeString("Change Your License", 520);
      NextButtonText = Localization.LocalizeString("Cancel", 521);
      LinkText = Localization.LocalizeString("Options", 522);
    }

    public BaseValidationStep NextStep
    {
      get;
      set;
    }

    public override Control GetMainContent()
    {
      var remove_license_icon = Icons.TryGet(ResourceIds.LicenseDiscovery_removeLicenseKeyPng);
      var logout_zoo_icon = Icons.TryGet(ResourceIds.LicenseDiscovery_logoutPng);
      var login_zoo_icon = Icons.TryGet(ResourceIds.LicenseDiscovery_loginPng);
      var connect_zoo_icon = Icons.TryGet(ResourceIds.LicenseDiscovery_zooIconPng);
      var enter_key_icon = Icons.TryGet(ResourceIds.LicenseDiscovery_anotherKeyPng);
      var assign_to_account_icon = Icons.TryGet(ResourceIds.LicenseDiscovery_assignToAccountPng);

      string remove_caption = string.Empty;
      // Kind checks run in order, and a later match overwrites an earlier one. A license of none
      // of these kinds keeps an empty caption with the logout icon.
      Icon remove_icon = logout_zoo_icon;
      if (UiModel.ExistingLicense != null)
      {
        if (UiModel.ExistingLicense.IsStandalone())
        {
          remove_caption = Localization.LocalizeString("Remove License", 523);
          remove_icon = remove_license_icon;
        }

        if (UiModel.ExistingLicense.IsNetwork() || UiModel.ExistingLicense.IsNetworkCheckedOut() || UiModel.ExistingLicense.IsNetworkLoanedOut())
        {
          remove_caption = Localization.LocalizeString("Disconnect from LAN Zoo", 524);
          remove_icon = remove_license_icon;
        }

        if (UiModel.ExistingLicense.IsCloudZoo())
        {
          remove_caption = string.Format(Localization.LocalizeString("Logout {0}", 525), UiModel.ExistingLicense.Data.RegisteredOwner);
          remove_icon = logout_zoo_icon;
        }
      }
      else
      {
        // With no existing license, the caption is the logout text with an empty owner name.
        remove_caption = string.Format(Localization.LocalizeString("Logout {0}", 525), string.Empty);
        remove_icon = logout_zoo_icon; 
      }
      
      var remove_license_button = new Button
      {
        Image = remove_icon,
        Text = remove_caption,
      };

      remove_license_button.Click += (object sender, EventArgs args) =>
      {
        // Removal suppresses the agreements and closes with RemoveAndLogout as the result.
        UiModel.ShowEulaAgreements = false;
        UiModel.Result = LicenseUiModelResult.RemoveAndLogout;
        Controller.Close();
      };

      var connect_to_lan_zoo_button = new Button
      {
        Text = Localization.LocalizeString("Use LAN Zoo", 526),
        Image = connect_zoo_icon,
      };

      connect_to_lan_zoo_button.Click += (object sender, EventArgs args) =>
      {
        // The LAN Zoo, login and enter-key buttons each set AbortManualKeyChange on UiModel before
        // pushing their step.
        UiModel.Result = LicenseUiModelResult.AbortManualKeyChange;
        Controller.Push(new SetZooServer(UiModel));
      };

      var login_button = new Button
      {
        Text = Localization.LocalizeString("Login", 571),
        Image = login_zoo_icon,
      };

      login_button.Click += (object sender, EventArgs args) =>
      {
        UiModel.Result = LicenseUiModelResult.AbortManualKeyChange;
        Controller.Push(new BeginLicenseDiscovery(UiModel));
      };

      var enter_key_button = new Button
      {
        Text = Localization.LocalizeString("Enter a license key", 527),
        Image = enter_key_icon,
      };

      enter_key_button.Click += (object sender, EventArgs args) =>
      {
        UiModel.Result = LicenseUiModelResult.AbortManualKeyChange;
        Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
      };

      var assign_button = new Button
      {
        Text = Localization.LocalizeString("Float between multiple computers", 528),
        Image = assign_to_account_icon,
      };

      assign_button.Click += (object sender, EventArgs args) =>
      {
        // Clears the product key before the account step, and unlike the other buttons sets no
        // Result.
        UiModel.License.Data.ProductLicense = string.Empty;
        Controller.Push(new RhinoAccountsNetworkActivityStep(UiModel));
      };

      var tbl_options = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(10, 60, 10, 10)
      };
      
      // Login is listed only for an existing license that is neither standalone nor cloud zoo, for
      // example a network license.
      if (UiModel?.ExistingLicense != null && !UiModel.ExistingLicense.IsStandalone() && !UiModel.ExistingLicense.IsCloudZoo())
      {
        tbl_options.Rows.Add(new TableRow(new TableCell(login_button)));
      }

      // Remove is always listed; its caption and icon come from the checks above.
      tbl_options.Rows.Add(new TableRow(new TableCell(remove_license_button)));

      // LAN Zoo is offered only when not running on a server, and only to replace a standalone or
      // cloud zoo license.
      if (!HostUtils.RunningOnServer)
      {
        if (UiModel?.ExistingLicense != null)
        {
          if (UiModel.ExistingLicense.IsStandalone() || UiModel.ExistingLicense.IsCloudZoo())
          {
            tbl_options.Rows.Add(new TableRow(new TableCell(connect_to_lan_zoo_button)));
          }
        }
      }

      tbl_options.Rows.Add(new TableRow(new TableCell(enter_key_button)));
      
      // Floating is offered only for a standalone license that has not expired.
      if (UiModel?.ExistingLicense != null && UiModel.ExistingLicense.IsStandalone() && !UiModel.ExistingLicense.Data.IsLicenseExpired())
      {
        tbl_options.Rows.Add(new TableRow(new TableCell(assign_button)));
      }

      // The trailing scaled empty row takes up spare height so the buttons stay at the top.
      tbl_options.Rows.Add(new TableRow(new TableCell(new Label())) { ScaleHeight = true });

      return tbl_options;
    }

    public override bool OnNextButtonClicked()
    {
      // Because Next reads Cancel here, it leaves change mode and closes without setting a Result.
      UiModel.ChangeLicense = false;
      Controller.Close();

      return true;
    }
  }
}
