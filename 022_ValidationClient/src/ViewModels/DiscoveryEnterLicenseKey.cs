/*
 * Step where the user types a license key, which is checked locally before license validation goes
 * ahead. The constructor may clear a key left on the shared LicenseUiModel. GetMainContent hosts
 * an EnterLicenseKeyView working on that model. Next runs Validate, which on success copies the
 * decoded license data into UiModel.License, and only then pushes DiscoveryValidateLicense.
 */
using System;

using Eto.Drawing;
using Eto.Forms;

using Rhino.DocObjects;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI;

using ValidationClient.Views;
using ValidationClient.UI.Views;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Models;

using ZooCommon;

using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;

// ReSharper disable once CheckNamespace
namespace ValidationClient.ViewModels
{
  class DiscoveryEnterLicenseKey : BaseValidationStep
  {
    EnterLicenseKeyView m_enter_license_key_view;

    public DiscoveryEnterLicenseKey(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public DiscoveryEnterLicenseKey(LicenseUiModel uiModel) : base(uiModel)
    {
      uiModel.ShowDiscoveryEnterKey = false;

      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      Title = Localization.LocalizeString("Enter License Key", 529);

      BackButtonText = DefaultBackButtonText;
      NextButtonText = DefaultNextButtonText;

      // The key is cleared only when discovery ran, succeeded and found no unassigned license; in
      // every other case the key already held is kept.
      if (UiModel.LicenseDiscoveryStatus == null)
      {
        return;
      }

      if (!UiModel.LicenseDiscoveryStatus.Success)
      {
        return;
      }

      if (!UiModel.LicenseDiscoveryStatus.Data.UnassignedLicenseFound)
      {
        UiModel.License.Data.ProductLicense = null;
      }
    }

    public BaseValidationStep NextStep
    {
      get;
      set;
    }

    public override Control GetMainContent()
    {
      var key_icon = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_enterLicenseKeyPng, new Size(64, 64))
      };

      string key_description = Localization.LocalizeString("Your license key was emailed to you when you purchased or began your evaluation period.", 530);
      var lbl_key_description = new Label
      {
        Wrap = WrapMode.Word,
        Font = Fonts.HeadingFont.ToEto(),
        Text = key_description,
        VerticalAlignment = VerticalAlignment.Center,
      };

      var tbl_key_description = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(0, 50, 0, 20),
      };

      tbl_key_description.Rows.Add(new TableRow(new TableCell(key_icon), new TableCell(lbl_key_description, true)) { ScaleHeight = true });

      // Each call builds a new view and EnterLicenseKey model, both on the same UiModel.
      m_enter_license_key_view = new EnterLicenseKeyView(new EnterLicenseKey(UiModel));

      var tbl_key = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(10, 8),
      };
      tbl_key.Rows.Add(new TableRow(new TableCell(m_enter_license_key_view)));

      var tbl_content = new TableLayout
      {
        Spacing = new Size(8, 8)
      };

      tbl_content.Rows.Add(new TableRow(new TableCell(tbl_key_description, true)) { ScaleHeight = true });
      tbl_content.Rows.Add(new TableRow(new TableCell(tbl_key)));
      tbl_content.Rows.Add(new TableRow(new TableCell(new Label())) { ScaleHeight = true });

      return tbl_content;
    }

    public override bool OnNextButtonClicked()
    {
      // Verify the license ourself, since if you enter expired-key, that means you have purchased already
      // but we also don't want to call the licensing code if it isn't a valid key.
      if (!Validate())
      {
        return false;
      }

      Controller.Push(new DiscoveryValidateLicense(UiModel, false));

      return true;
    }

    public bool Validate()
    {
      // Checks the typed key against the product parameters. The grace-period flag is computed
      // from Time.NtpDateTimeNow() rather than the local clock.
      var result = UiModel.ZooClientParameters.VerifyLicenseKey(UiModel.License.Data.ProductLicense, null,
          DateTime.MinValue, UiModel.License.IsLicenseValidationGracePeriodExpired(Time.NtpDateTimeNow()),
          out var data);

      switch (result)
      {
        // None keeps the user on the step without a message; Invalid shows a message first.
        case ValidateResult.None:
          return false;

        case ValidateResult.Invalid:
          MessageBox.Show("License is not valid.", string.Empty, MessageBoxType.Information);
          return false;

        case ValidateResult.Valid:
          // On success the decoded data is applied first. Then the product id, the owner and
          // organization from registration, and this machine's host name are written into
          // UiModel.License.
          UiModel.SetLicenseData(data);

          UiModel.License.Header.PluginId = UiModel.ZooClientParameters.ProductGuid;

          UiModel.License.Data.RegisteredOwner = UiModel.Registration.Name;
          UiModel.License.Data.RegisteredOrganization = UiModel.Registration.Organization;

          UiModel.License.Owner = ZooClientSettings.LocalHostName();

          UiModel.License.CopyPluginLicenseData(data, UiModel.ZooClientParameters);

          break;
      }

      // Valid, and any result not listed in the switch, return true.
      return true;
    }
  }
}
