/*
 * Shows the expired-license page with two ways out: entering another key, or running without
 * saving. The enter-key button pushes the key-entry step. The run button rewrites the shared
 * UiModel license as an evaluation license in viewer-only mode. If the discovery status carries an
 * expired evaluation key that verifies, it also stores the verified license data and pushes
 * ConnectToServer before the dialog closes.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ZooCommon;

namespace ValidationClient.ViewModels
{
  class DiscoveryLicenseExpired : BaseValidationStep
  {
    public ValidationClient.UI.ViewModels.BaseValidationStep NextStep { get; set; }

    /// <summary>
    /// Runs the one-argument setup first, then records nextStep.
    /// </summary>
    public DiscoveryLicenseExpired(LicenseUiModel uiModel, ValidationClient.UI.ViewModels.BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public DiscoveryLicenseExpired(LicenseUiModel uiModel) : base(uiModel)
    {
      // Only the back button label is set; the page's choices are offered through the two buttons
      // in its body.
      AgreesToEula = true;
      Title = Localization.LocalizeString("License Expired", 433);
      BackButtonText = BaseValidationStep.DefaultBackButtonText;
    }
    
    public override Control GetMainContent()
    {
      var icon_main = new ImageView {Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_genericErrorIconPng, new Size(64, 64))};
      var body_lbl = new Label
      {
        Wrap = WrapMode.Word,
        Font = Fonts.HeadingFont.ToEto(),
        Text = Localization.LocalizeString("Your Rhino license has expired.\r\n\r\nRhino will no longer save or load third-party plug-ins.", 434),
        VerticalAlignment = VerticalAlignment.Center,
        TextAlignment = TextAlignment.Left
      };


      var tbl_icon_description = new TableLayout
                                {  
                                  Spacing = new Size(8, 8),
                                  Padding = new Padding(0, 50, 0, 10)
                                };
      // The icon cell is sized to its content and the label cell scales to fill the remaining
      // width.
      tbl_icon_description.Rows.Add(new TableRow {Cells = {
                                                            new TableCell(icon_main),
                                                            new TableCell(body_lbl, true)
                                                          },
                                                          ScaleHeight = true
                                                 });

      var icon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_enterAnotherKey2xPng, new Size(24, 24));
      var enter_another_key_button = new Button {Text = Localization.LocalizeString("Enter another license key", 546), Image = icon};

      var  backicon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_assignToComputerPng, new Size(24, 24));
      var bypass_and_run_button = new Button {Text = Localization.LocalizeString("Run Without Saving", 450), Image = backicon };
     
      enter_another_key_button.Click += (sender, args) =>
      {
        Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
      };
      // Expects UiModel's LicenseDiscoveryStatus, its Data, License and ZooClientParameters to be
      // non-null, since each is dereferenced without a check.
      bypass_and_run_button.Click += (sender, args) =>
      {
        if (!string.IsNullOrEmpty(UiModel.LicenseDiscoveryStatus.Data.ExpiredEvalKey))
        {
          UiModel.License.Data.ProductLicense = UiModel.LicenseDiscoveryStatus.Data.ExpiredEvalKey;
        }

        // Viewer-only mode and a fresh evaluation header are set whether or not a key follows.
        // Without an expired key, the model is left in this state when the dialog closes.
        UiModel.ViewerModeOnly = true;
        UiModel.License.Header.ProductId = UiModel.ZooClientParameters.ProductGuid;
        UiModel.License.Header.LicenseId = Guid.NewGuid();
        UiModel.License.Header.BuildType = LicenseBuildType.Evaluation;
        if (!string.IsNullOrEmpty(UiModel.LicenseDiscoveryStatus.Data.ExpiredEvalKey))
        {
          UiModel.License.Data.ProductLicense = UiModel.LicenseDiscoveryStatus.Data.ExpiredEvalKey;
          // Verification uses NTP time to decide whether the validation grace period has expired.
          // Any result other than Success keeps the header changes but stores no license data.
          if (UiModel.ZooClientParameters.VerifyLicenseKey(UiModel.License.Data.ProductLicense, null, DateTime.MinValue, UiModel.License.IsLicenseValidationGracePeriodExpired(Time.NtpDateTimeNow()), out var license_data) == Rhino.PlugIns.ValidateResult.Success)
          {
            // On success, the verified data goes into the license, the local host name becomes its
            // owner, and the result is marked Standalone before ConnectToServer is pushed.
            UiModel.SetLicenseData(license_data);
            UiModel.License.Owner = ZooClientSettings.LocalHostName();
            UiModel.License.CopyPluginLicenseData(license_data, UiModel.ZooClientParameters);
            UiModel.Result = LicenseUiModelResult.Standalone;
            Controller.Push(new ConnectToServer(UiModel));
          }
        }

        // Close runs on every path, including right after ConnectToServer was pushed.
        Controller.Close();
      };

      var tableLayout = new TableLayout {Spacing = new Size(8, 8), Padding = new Padding(40, 20)};
      tableLayout.Rows.Add(new TableRow {Cells = {new TableCell(enter_another_key_button)}});
      tableLayout.Rows.Add(new TableRow {Cells = {new TableCell(bypass_and_run_button)}});
      
      var tableLayout_all = new TableLayout {Spacing = new Size(8, 8)};
      
      tableLayout_all.Rows.Add(new TableRow { Cells = {new TableCell(tbl_icon_description) }});
      tableLayout_all.Rows.Add(new TableRow {Cells = {new TableCell(tableLayout)}});
      // An empty height-scaling row keeps the buttons and text at the top.
      tableLayout_all.Rows.Add(new TableRow {Cells = {new TableCell(new Label(), false)}, ScaleHeight = true});

      return tableLayout_all;
    }
  }
}
