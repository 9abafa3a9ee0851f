/*
 * Builds the wizard page that offers to lock a license to this computer: a heading with an image,
 * then one button whose caption includes HostUtils.DeviceName. Clicking the button opens an
 * application-modal OK/Cancel warning. Only on OK does it call LicenseUtils.LogoutOfCloudZoo and
 * push a ConnectToServer step. That step is built on the same UiModel, so it sees whatever state
 * this step was shown with.
 */
using Rhino;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using System;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;

namespace ValidationClient.ViewModels
{
  class DiscoveryLicenseReadyToMoveCloudZoo : BaseValidationStep
  {
    /// <summary>
    /// Chains to the single-argument constructor so the EULA flag, title and back-button text are
    /// set first, then stores NextStep.
    /// </summary>
    public DiscoveryLicenseReadyToMoveCloudZoo(LicenseUiModel uiModel, BaseValidationStep nextStep)
      : this(uiModel)
    {
      NextStep = nextStep;
    }

    public DiscoveryLicenseReadyToMoveCloudZoo(LicenseUiModel uiModel)
      : base(uiModel)
    {
      AgreesToEula = true;
      Title = Rhino.UI.Localization.LocalizeString("Lock to Single Computer", 557);
      BackButtonText = DefaultBackButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    public override Eto.Forms.Control GetMainContent()
    {
      var warningImage = new Eto.Forms.ImageView
      {
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_readyToMovePng, new Eto.Drawing.Size(64, 64))
      };
      // If the lookup yields null, the label falls back to an empty string below rather than a
      // null Text.
      var label = Rhino.UI.Localization.LocalizeString("Your license is in your Rhino account and can float to any of your computers.", 558);
      var textLayout = new Eto.Forms.Label
      {
        Wrap = Eto.Forms.WrapMode.Word,
        Font = Fonts.HeadingFont.ToEto(),
        Text = label ?? "",
        VerticalAlignment = Eto.Forms.VerticalAlignment.Top,
        TextAlignment = Eto.Forms.TextAlignment.Left
      };
      var warningLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
        Padding = new Eto.Drawing.Padding(10, 50, 10, 10)
      };
      // The second TableCell argument (true) lets the text cell take the spare width while the
      // image cell keeps its own size. ScaleHeight gives this row the layout's spare height.
      warningLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(warningImage), new Eto.Forms.TableCell(textLayout, true))
      {
        ScaleHeight = true
      });
      var button = new Eto.Forms.Button();
      var icon = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_assignToComputerPng, new Eto.Drawing.Size(24, 24));
      // The device name fills the {0} placeholder in the localized caption.
      button.Text = string.Format(Rhino.UI.Localization.LocalizeString("Lock to this computer '{0}'", 559), HostUtils.DeviceName);
      button.Image = icon;
      button.Click += (sender, args) =>
      {
        // Verify user wants to proceed with this option
        var result = Dialogs.ShowMessage(null,
          Rhino.UI.Localization.LocalizeString("Your license will be locked to this computer. No other computers will be able to use it.", 560),
          Rhino.UI.Localization.LocalizeString("Warning", 561),
          ShowMessageButton.OKCancel, ShowMessageIcon.Information, ShowMessageDefaultButton.DefaultButton1, ShowMessageOptions.TopMost, ShowMessageMode.ApplicationModal);
        // Cancel, or any answer other than OK, leaves without logging out or changing the step.
        if (result != ShowMessageResult.OK)
          return;

        // The logout runs before the next step is pushed, so ConnectToServer is shown only after
        // this call has returned.
        LicenseUtils.LogoutOfCloudZoo();

        var connectToServerStep = new ConnectToServer(UiModel);

        Controller.Push(connectToServerStep);
      };

      var buttonLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
        Padding = new Eto.Drawing.Padding(30, 10)
      };
      buttonLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(button)));

      var tableLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
      };
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(warningLayout)));
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(buttonLayout)));
      // An empty label in a height-scaling row takes up the leftover space and keeps the content
      // above it pinned to the top.
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(new Eto.Forms.Label())) { ScaleHeight = true });
      return tableLayout;
    }
  }
}
