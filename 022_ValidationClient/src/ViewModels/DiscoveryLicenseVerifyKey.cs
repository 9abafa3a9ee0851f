/*
 * Builds a page telling the user their key may be in use on another device. One button pushes
 * DiscoveryEnterLicenseKey with the shared UiModel. A link opens a license report web page with
 * the registered email passed as a query parameter. A final empty row takes up the leftover
 * height.
 */
using Eto.Drawing;
using Eto.Forms;
using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.Runtime;
using Rhino.UI;
using System;
using System.Diagnostics;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.Views;

namespace ValidationClient.ViewModels
{
  class DiscoveryLicenseVerifyKey : BaseValidationStep
  {
    public DiscoveryLicenseVerifyKey(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;
    /// <summary>
    /// Sets the page's flags and localized title. ShowDiscoveryModeOptions is turned on here,
    /// unlike the license server page.
    /// </summary>
    public DiscoveryLicenseVerifyKey(LicenseUiModel uiModel)
      : base(uiModel)
    {
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      BackButtonText = DefaultBackButtonText;
      Title = LocalizeString("Verify Your License Key");
    }
    public BaseValidationStep NextStep { get; set; }
    public override Control GetMainContent()
    {
      var imageView = new ImageView { Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_notFoundPng, new Size(64, 64)) };
      var statusLabel = new Label{Text = LocalizeString("Your license key may be in use on another device."), TextAlignment = MessageTextAlignment, Wrap = WrapMode.Word, Font = Rhino.UI.Fonts.HeadingFont.ToEto()};
      var tableLayout1 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 20) };
      // Neither cell scales, so the heading takes its natural width next to the 64x64 icon.
      tableLayout1.Rows.Add(
        new TableRow(
          new TableCell(imageView) { ScaleWidth = false },
          new TableCell(statusLabel) { ScaleWidth = false }
        ));

      var icon = Icons.TryGet(ResourceIds.LicenseDiscovery_enterAnotherKey2xPng, new Size(24, 24));
      var enterLicenseKeyButton = new Button { Text = LocalizeString("Enter a license key"), Image = icon };
      enterLicenseKeyButton.Click += (sender, args) =>
      {
        // A new entry step is pushed on each click, carrying the same UiModel.
        Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
      };

      var licenseKeyLabel = new WrappingLinkLabel {Text = LocalizeString("Find my license key"), TextAlignment = TextAlignment.Right};
      string license_report_url = $"https://www.vendor.example/licenses/report?email={Uri.EscapeDataString(UiModel.Registration.EmailAddress ?? "")}";
      licenseKeyLabel.Click += (sender, args) =>
      {
        // UseShellExecute must be true so the URL opens in the default browser; with false, .NET
        // would try to run the URL as a program.
        Process.Start(new ProcessStartInfo(license_report_url) { UseShellExecute = true });
      };

      // The entry button sits above the link in one padded block, indented 40 from the left.
      var tableLayout2 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(40, 8) };
      tableLayout2.Rows.Add(new TableRow(new TableCell(enterLicenseKeyButton) { ScaleWidth = false }));
      tableLayout2.Rows.Add(new TableRow(new TableCell(licenseKeyLabel) { ScaleWidth = false }));

      var masterTableLayout = new TableLayout { Spacing = new Size(8, 8) };
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout1) { ScaleWidth = false }));
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout2) { ScaleWidth = false }));
      // This filler row stretches vertically so both blocks stay at the top of the page.
      masterTableLayout.Rows.Add(new TableRow(new TableCell(new Label()) { ScaleWidth = false }) { ScaleHeight = true });
      return masterTableLayout;
    }
  }
}
