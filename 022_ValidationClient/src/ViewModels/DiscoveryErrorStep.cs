/*
 * Shows a license-discovery error page built from the status stored on the shared UiModel, and
 * turns that status's ContinueToStep value into the next wizard step. GetMainContent reads
 * LicenseDiscoveryStatus.Data for the message, optional icon and optional link. It falls back to a
 * stock error icon and a localized message when those are missing. Clicking Next maps
 * ContinueToStep to a new step pushed onto Controller. The step relies on an earlier step having
 * stored the discovery status on UiModel before it is shown.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.Views;

namespace ValidationClient.ViewModels
{
  class DiscoveryErrorStep : BaseValidationStep
  {
    /// <summary>
    /// Runs the one-argument setup first, then records nextStep.
    /// </summary>
    public DiscoveryErrorStep(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public DiscoveryErrorStep(LicenseUiModel uiModel) : base(uiModel)
    {
      // The EULA agreement is preset and discovery-mode options are shown. The title comes
      // straight from the status data, so it stays null when no status is present.
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      Title = UiModel?.LicenseDiscoveryStatus?.Data?.Title;
      NextButtonText = BaseValidationStep.DefaultNextButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    public override Control GetMainContent()
    { 
      var icon_main = new ImageView {Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_errorIconPng, new Size(64, 64))};
      var lbl_description = Localization.LocalizeString("An error has occurred.", 536);
      // Any non-null status replaces the localized fallback. If its Message is null, the label is
      // empty rather than showing the default text.
      if (UiModel?.LicenseDiscoveryStatus != null) lbl_description = UiModel?.LicenseDiscoveryStatus?.Data?.Message ?? "";
      var body_lbl = new Label
                     {
                       Wrap       = WrapMode.Word,
                       Font       = Fonts.HeadingFont.ToEto(),
                       Text       = lbl_description,
                       VerticalAlignment = VerticalAlignment.Center,
                       TextAlignment = TextAlignment.Left
                     };

      // The server can name an icon, which is looked up by runtime resource id. It replaces the
      // stock error icon only when the name resolves and the loaded view's size is not (-1, -1).
      if (UiModel?.LicenseDiscoveryStatus?.Data?.IconId != null)
      {
        var icon_name = Assets.Rhino.Eto.Icons.RuntimeResourceId(UiModel.LicenseDiscoveryStatus.Data.IconId);
        if (!string.IsNullOrEmpty(icon_name))
        {
          var icon_cand = new ImageView { Image = Assets.Rhino.Eto.Icons.TryGet(icon_name, new Size(64, 64)) };
          if (icon_cand.Size != new Size(-1, -1))
            icon_main = icon_cand;
        }
      }

      var link_label = new WrappingLinkLabel
                        {
                          Text = UiModel?.LicenseDiscoveryStatus?.Data?.LinkText,
                          TextAlignment = TextAlignment.Center
                        };
      // The link opens only absolute http or https URLs. A null Url, or one of any other shape,
      // makes the click do nothing.
      link_label.Click += (sender, args) =>
      {
        var url = UiModel?.LicenseDiscoveryStatus?.Data?.Url;
        if (url == null) return;
        if (!(Uri.TryCreate(url, UriKind.Absolute, out Uri uriResult)
              && (uriResult.Scheme == Uri.UriSchemeHttp || uriResult.Scheme == Uri.UriSchemeHttps)))
        {
          // invalid URL
          return;
        }

        // UseShellExecute hands the URL to the operating system's default handler instead of
        // starting it as an executable.
        System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(url) { UseShellExecute = true });
      };

      var tbl_icon_description = new TableLayout
                                 {
                                   Spacing = new Size(10, 8),
                                   Padding = new Padding(0, 50, 0, 10)
                                 };
      // The icon cell keeps its natural width while the label cell scales, so wrapped text fills
      // the remaining width.
      tbl_icon_description.Rows.Add(new TableRow
                                    { 
                                      Cells = {
                                                new TableCell(icon_main, false),
                                                new TableCell(body_lbl, true)
                                              },
                                      ScaleHeight = true
                                    });

      var tableLayout = new TableLayout {Spacing = new Size(8, 8)};
      tableLayout.Rows.Add(new TableRow {Cells = {new TableCell(tbl_icon_description, false)}});
      // The link row is added only when LinkText is non-empty, so no blank link row appears.
      if (!string.IsNullOrEmpty(UiModel?.LicenseDiscoveryStatus?.Data?.LinkText))
        tableLayout.Rows.Add(new TableRow {Cells = {new TableCell(link_label, false)}});
      // An empty label in a height-scaling last row takes the spare vertical space, which keeps
      // the content at the top.
      tableLayout.Rows.Add(new TableRow {Cells = {new TableCell(new Label(), false)}, ScaleHeight = true});

      return tableLayout;
    }
    
    /// <summary>
    /// Every path pushes exactly one step and returns true. A null or unrecognized ContinueToStep
    /// falls back to BeginLicenseDiscovery, which restarts discovery.
    /// </summary>
    public override bool OnNextButtonClicked()
    {
      if (UiModel?.LicenseDiscoveryStatus?.Data?.ContinueToStep == null)
      {
        //default action for next... Hope this doesn't happen.
        Controller.Push(new BeginLicenseDiscovery(UiModel));
        return true;
      }

      switch (UiModel.LicenseDiscoveryStatus.Data.ContinueToStep)
      {
        case "DiscoveryEnterLicenseKey":
          Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
          return true;
        case "BeginLicenseDiscovery":
          Controller.Push(new BeginLicenseDiscovery(UiModel));
          return true;
        case "DiscoveryFoundLicenseLogin":
          Controller.Push(new DiscoveryFoundLicenseLogin(UiModel));
          return true;
        case "DiscoveryFoundZooServer":
          Controller.Push(new DiscoveryFoundZooServer(UiModel));
          return true;
        case "DiscoveryLicenseInUse":
          Controller.Push(new DiscoveryLicenseInUse(UiModel));
          return true;
        case "DiscoveryLicenseReadyToAssign":
          Controller.Push(new DiscoveryLicenseReadyToAssign(UiModel));
          return true;
        case "DiscoveryLicenseReadyToMove":
          Controller.Push(new DiscoveryLicenseReadyToMove(UiModel));
          return true;
        case "DiscoveryNotFoundDialog":
          Controller.Push(new DiscoveryNotFoundDialog(UiModel));
          return true;
        // Keys are compared as exact, case-sensitive strings, and some differ from the class they
        // open. For example, PreviousLicenseKey opens DiscoveryPreviousLicenseKey, so renaming a
        // class leaves the expected string unchanged.
        case "PreviousLicenseKey":
          Controller.Push(new DiscoveryPreviousLicenseKey(UiModel));
          return true;
        case "DiscoveryValidateLicense":
          Controller.Push(new DiscoveryValidateLicense(UiModel, false));
          return true;
        case "DiscoveryWrongEmailAddress":
          Controller.Push(new DiscoveryWrongEmailAddress(UiModel));
          return true;
        case "DiscoveryReadyToMoveCloudZoo":
          Controller.Push(new DiscoveryLicenseReadyToMoveCloudZoo(UiModel));
          return true;
        case "DiscoveryReadyToMoveLanZoo":
          Controller.Push(new DiscoveryLicenseReadyToMoveLanZoo(UiModel));
          return true;
        default:
          //default action for next... Hope this doesn't happen.
          Controller.Push(new BeginLicenseDiscovery(UiModel));
          return true;
      }
    }
  }
}
