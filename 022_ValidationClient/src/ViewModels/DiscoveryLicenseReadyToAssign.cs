/*
 * Builds the wizard page that offers either to float a license through the user's account or to
 * lock it to this computer. The float button always pushes the accounts step. The lock button is
 * added unless the model offers cloud Zoo only. When the license is already the existing one, it
 * completes directly; otherwise it may first fill the shared LicenseUiModel's license from
 * discovery data, then pushes the server connection step.
 */
using System;
using Eto;
using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Runtime;
using Rhino.UI;
using ValidationClient.Controllers;

using WrapMode = Eto.Forms.WrapMode;

namespace ValidationClient.ViewModels;

internal class DiscoveryLicenseReadyToAssign : UI.ViewModels.BaseValidationStep
{
    public DiscoveryLicenseReadyToAssign(UI.Models.LicenseUiModel uiModel, UI.ViewModels.BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;

    public DiscoveryLicenseReadyToAssign(UI.Models.LicenseUiModel uiModel) : base(uiModel)
    {
      AgreesToEula = true;
      Title = Localization.LocalizeString("Ready To Assign", 547);
      BackButtonText = DefaultBackButtonText;
    }

    public UI.ViewModels.BaseValidationStep NextStep { get; set; }

    public override Eto.Forms.Control GetMainContent()
    {
      ImageView icon = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_readyToAssignPng, new Size(64, 64))
      };
      string message = Localization.LocalizeString(
        "Float your license between computers by assigning it to your account.", 548);
      Label label = new Label
      {
        Wrap = WrapMode.Word,
        Font = Fonts.HeadingFont.ToEto(),
        Text = message ?? "",
        VerticalAlignment = VerticalAlignment.Center,
        TextAlignment = TextAlignment.Left
      };
      TableLayout tableLayout1 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(0, 50, 0, 10)
      };
      tableLayout1.Rows.Add(new TableRow(new TableCell[2]
      {
        new TableCell(icon, false),
        new TableCell(label, true)
      })
      {
        ScaleHeight = true
      });
      Eto.Drawing.Icon icon1 = Icons.TryGet(ResourceIds.LicenseDiscovery_assignToAccountPng, new Size(24, 24));
      Button button1 = new Button
      {
        Text = Localization.LocalizeString("Float license between computers", 549),
        Image = icon1
      };
      // Floating goes to the accounts step whatever discovery found.
      button1.Click += (sender, args) =>
        Controller.Push(new UI.ViewModels.RhinoAccountsNetworkActivityStep(UiModel));
      Eto.Drawing.Icon icon2 = Icons.TryGet(ResourceIds.LicenseDiscovery_assignToComputerPng, new Size(24, 24));
      Button button2 = new Button
      {
        Text = string.Format(Localization.LocalizeString("Lock to this computer '{0}'", 550),
          HostUtils.DeviceName),
        Image = icon2
      };
      button2.Click += (sender, args) =>
      {
        // Treated as false when the discovery status or its data is missing.
        bool licenseFound = UiModel.LicenseDiscoveryStatus?.Data?.UnassignedLicenseFound ?? false;
        // The non-short-circuit & evaluates both sides. When the current serial number equals the
        // existing license's and discovery reported an unassigned license, the wizard goes
        // straight to the complete step.
        if (UiModel.ExistingLicense?.SerialNo == UiModel.License.SerialNo & licenseFound)
        {
          Controller.Push(new UI.ViewModels.CompleteStep(UiModel));
        }
        else
        {
          // License data is rebuilt only when discovery found an unassigned license. Otherwise the
          // current license is passed on unchanged to the server step.
          if (UiModel.LicenseDiscoveryStatus != null & licenseFound)
          {
            LicenseData licenseResult;
            // The key is verified with the grace-period flag computed at the current network time.
            // The result becomes the model's license data before the lines below overwrite the
            // plug-in id, owner and registration fields.
            UiModel.ZooClientParameters.VerifyLicenseKey(UiModel.License.Data.ProductLicense, null, DateTime.MinValue,
              UiModel.License.IsLicenseValidationGracePeriodExpired(ZooCommon.Time.NtpDateTimeNow()), out licenseResult);
            UiModel.SetLicenseData(licenseResult);
            UiModel.License.Header.PluginId = UiModel.ZooClientParameters.ProductGuid;
            UiModel.License.Data.RegisteredOwner = UiModel.Registration.Name;
            UiModel.License.Data.RegisteredOrganization = UiModel.Registration.Organization;
            // The owner becomes this computer's host name as reported by the client settings.
            UiModel.License.Owner = ZooCommon.ZooClientSettings.LocalHostName();
            // The plug-in license data is copied last, after the header and registration fields
            // are set.
            ZooCommon.ExtensionMethods.CopyPluginLicenseData(UiModel.License, licenseResult, UiModel.ZooClientParameters);
          }
          // Reached both after the rebuild and when no unassigned license was found.
          Controller.Push(new UI.ViewModels.ConnectToServer(UiModel));
        }
      };
      TableLayout tableLayout2 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(40, 20)
      };
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(button1, false)
      }));
      // Locking to this computer is hidden when only cloud Zoo is offered, which leaves floating
      // as the single choice.
      if (!UiModel.OfferCloudZooOnly)
      {
        tableLayout2.Rows.Add(new TableRow(new TableCell[1]
        {
          new TableCell(button2, false)
        }));
      }
      TableLayout tableLayout3 = new TableLayout
      {
        Spacing = new Size(8, 8)
      };
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout1, false)
      }));
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout2, false)
      }));
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(new Label(), false)
      })
      {
        ScaleHeight = true
      });
      return tableLayout3;
    }
}
