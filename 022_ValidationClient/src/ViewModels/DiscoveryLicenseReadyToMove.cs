/*
 * Builds the wizard page shown when the license is already on another computer, offering to float
 * it through the user's account or to lock it here. The device name comes from the first
 * discovered device in the shared LicenseUiModel. Locking asks the user to confirm removal from
 * that device before pushing the server connection step. Next pushes a fresh discovery start step
 * instead of moving on.
 */
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Runtime;
using Rhino.UI;
using ValidationClient.UI.ViewModels;
using WrapMode = Eto.Forms.WrapMode;

namespace ValidationClient.ViewModels;

internal class DiscoveryLicenseReadyToMove : BaseValidationStep
{
    public DiscoveryLicenseReadyToMove(UI.Models.LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;

    public DiscoveryLicenseReadyToMove(UI.Models.LicenseUiModel uiModel) : base(uiModel)
    {
      AgreesToEula = true;
      Title = Localization.LocalizeString("Float Your License", 551);
      BackButtonText = DefaultBackButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    public override Eto.Forms.Control GetMainContent()
    {
      // Shown when discovery reports no device with a name; a discovered name replaces it just
      // below.
      string device = "Computer 123";
      ImageView icon = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_readyToMovePng, new Size(64, 64))
      };
      DiscoveredDevices discoveredDevices = UiModel?.LicenseDiscoveryStatus?.Data?.DiscoveredOnDevices?.FirstOrDefault();
      if (discoveredDevices?.DeviceName != null)
        device = discoveredDevices.DeviceName;
      // The newline puts the quoted device name on its own line under the sentence.
      string message = string.Format(Localization.LocalizeString("This license is already on computer\n'{0}'", 552), device);
      Label label = new Label
      {
        Wrap = WrapMode.Word,
        Font = Fonts.HeadingFont.ToEto(),
        Text = message ?? "",
        VerticalAlignment = VerticalAlignment.Center,
        TextAlignment = MessageTextAlignment
      };
      TableLayout tableLayout1 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(10, 50, 10, 10)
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
        Text = Localization.LocalizeString("Float license between computers", 553),
        Image = icon1
      };
      // Floating pushes the accounts step with no confirmation.
      button1.Click += (sender, args) => Controller.Push(new RhinoAccountsNetworkActivityStep(UiModel));
      Eto.Drawing.Icon icon2 = Icons.TryGet(ResourceIds.LicenseDiscovery_assignToComputerPng, new Size(24, 24));
      Button button2 = new Button
      {
        Text = string.Format(Localization.LocalizeString("Lock to this computer '{0}'", 554), HostUtils.DeviceName),
        Image = icon2
      };
      button2.Click += (sender, args) =>
      {
        // When the existing and current serial numbers match, the page goes straight to completion
        // without the removal warning.
        if (UiModel.ExistingLicense.SerialNo == UiModel.License.SerialNo)
          Controller.Push(new CompleteStep(UiModel));
        else if (Dialogs.ShowMessage(null,
                   string.Format(Localization.LocalizeString("This will remove your license from '{0}'", 555),
                     device), Localization.LocalizeString("Warning", 556), ShowMessageButton.OKCancel,
                   ShowMessageIcon.Information) == ShowMessageResult.OK)
        {
          Controller.Push(new ConnectToServer(UiModel));
        }
      };
      // Each button sits in its own padded table, so the two paddings add up to the vertical gap
      // between them.
      TableLayout tableLayout2 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(30, 10)
      };
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(button1, false)
      }));
      TableLayout tableLayout3 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(30, 10)
      };
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(button2, false)
      }));
      TableLayout tableLayout4 = new TableLayout
      {
        Spacing = new Size(8, 8)
      };
      tableLayout4.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout1, false)
      }));
      tableLayout4.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout2, false)
      }));
      tableLayout4.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout3, false)
      }));
      // This empty row absorbs all extra height, keeping the buttons and heading at the top.
      tableLayout4.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(new Label(), false)
      })
      {
        ScaleHeight = true
      });
      return tableLayout4;
    }

    public override bool OnNextButtonClicked()
    {
      // Pushes a new discovery start step rather than completing, and true reports the click as
      // handled.
      Controller.Push(new BeginLicenseDiscovery(UiModel));
      return true;
    }
}
