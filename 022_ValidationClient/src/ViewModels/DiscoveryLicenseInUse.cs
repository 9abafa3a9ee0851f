/*
 * Builds the wizard page shown when discovery finds the entered license key already assigned to
 * another device. GetMainContent reads the first discovered device name and an optional discovery
 * message from the shared LicenseUiModel. Its button pushes the license key entry step onto the
 * controller so the user can try a different key.
 */
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.ViewModels;
using WrapMode = Eto.Forms.WrapMode;

namespace ValidationClient.ViewModels;

internal class DiscoveryLicenseInUse : BaseValidationStep
{
    public DiscoveryLicenseInUse(UI.Models.LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;

    public DiscoveryLicenseInUse(UI.Models.LicenseUiModel uiModel) : base(uiModel)
    {
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      Title = Localization.LocalizeString("License In Use", 544);
    }

    public BaseValidationStep NextStep { get; set; }

    public override Eto.Forms.Control GetMainContent()
    {
      // The back button text is set only when the step allows going back.
      if (CanGoBack)
      {
        BackButtonText = DefaultBackButtonText;
      }
      string computerName = string.Empty;
      // Only the first discovered device is shown. With no devices, or a device with no name, the
      // name line stays empty.
      DiscoveredDevices discoveredDevices = UiModel?.LicenseDiscoveryStatus?.Data?.DiscoveredOnDevices?.FirstOrDefault();
      if (discoveredDevices?.DeviceName != null)
        computerName = discoveredDevices.DeviceName;
      ImageView icon = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_licenseInUsePng, new Size(64, 64))
      };
      string message = Localization.LocalizeString("The license key you entered is assigned to the following device and cannot be used here.", 545);
      string customMessage = UiModel?.LicenseDiscoveryStatus?.Data?.Message;
      // A message supplied by discovery replaces the default text. The device name is then
      // cleared, so the bold name label under it shows nothing.
      if (!string.IsNullOrEmpty(customMessage))
      {
        message = customMessage;
        computerName = string.Empty;
      }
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
      // The icon keeps its size while the label cell scales, so long text wraps beside the icon.
      tableLayout1.Rows.Add(new TableRow(new TableCell[2]
      {
        new TableCell(icon, false),
        new TableCell(label, true)
      })
      {
        ScaleHeight = true
      });
      Label label1 = new Label
      {
        Text = computerName,
        TextAlignment = TextAlignment.Center,
        Font = Fonts.BoldHeadingFont.ToEto()
      };
      Eto.Drawing.Icon icon1 = Icons.TryGet(ResourceIds.LicenseDiscovery_enterAnotherKey2xPng, new Size(24, 24));
      Button button = new Button
      {
        Text = Localization.LocalizeString("Enter another license key", 546),
        Image = icon1
      };
      // A new key-entry step is pushed on top of this one, sharing the same UiModel.
      button.Click += (sender, args) => Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
      TableLayout tableLayout2 = new TableLayout
      {
        Spacing = new Size(8, 20), 
        Padding = new Padding(40, 20)
      };
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(label1, false)
      }));
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(button, false)
      }));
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
      // This empty row takes all the extra height, keeping the content above it at the top of the
      // page.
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
