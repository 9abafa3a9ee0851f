/*
 * Builds the page that confirms which email the license will be tied to. The heading and icon come
 * first, the registered email sits on its own row below them, then the choices follow. "Try a
 * different email" pushes BeginLicenseDiscovery and "Enter a license key" pushes
 * DiscoveryEnterLicenseKey, each with the same UiModel. Two links open web pages in the default
 * browser: a license report for the escaped email, and a store page.
 */
using Rhino;
using Eto.Drawing;
using Eto.Forms;
using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI;
using System;
using System.Diagnostics;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.Views;

namespace ValidationClient.ViewModels
{
  class DiscoveryNotFoundDialog : BaseValidationStep
  {
    public DiscoveryNotFoundDialog(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;
    /// <summary>
    /// Same setup as the other discovery pages: accepted EULA flag, discovery mode options shown,
    /// default back text and a localized title.
    /// </summary>
    public DiscoveryNotFoundDialog(LicenseUiModel uiModel)
      : base(uiModel)
    {
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      BackButtonText = DefaultBackButtonText;
      Title = LocalizeString("Prepare to License");
    }
    public BaseValidationStep NextStep { get; set; }

    public override Control GetMainContent()
    {
      var imageView = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_notFoundPng, new Size(64, 64)) };
      var statusLabel = new Label { Text = LocalizeString("You are about to associate your license with the email:"), TextAlignment = TextAlignment.Left, Font = Rhino.UI.Fonts.HeadingFont.ToEto() };
      // The email is read once, when the content is built. A null address leaves the label empty,
      // while the report link below swaps null for an empty string.
      var emailLabel = new Label { Text = UiModel.Registration.EmailAddress, TextAlignment = MessageTextAlignment };
      var tableLayout1 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      // The image and heading share the first row. The email is added to the master layout as a
      // separate row, so it appears under this pair rather than beside it.
      tableLayout1.Rows.Add(
        new TableRow(
          new TableCell(imageView) { ScaleWidth = false },
          new TableCell(statusLabel) { ScaleWidth = false }
        )
      );

      var icon = Icons.TryGet(ResourceIds.LicenseDiscovery_emailIconPng, new Size(24, 24));
      var changeEmailButton = new Button { Text = LocalizeString("Try a different email"), Image = icon };
      changeEmailButton.Click += (sender, args) =>
      {
        // Going back to the start of discovery reuses the same UiModel, so a new email entered
        // there replaces the one shown here.
        Controller.Push(new BeginLicenseDiscovery(UiModel));
      };

      var icon2 = Icons.TryGet(ResourceIds.LicenseDiscovery_enterLicenseKeyPng, new Size(24, 24));
      var enterLicenseKeyButton = new Button { Text = LocalizeString("Enter a license key"), Image = icon2 };
      enterLicenseKeyButton.Click += (sender, args) =>
      {
        Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
      };

      var licenseKeyLabel = new WrappingLinkLabel { Text = LocalizeString("Find my license key"), TextAlignment = TextAlignment.Right };
      // Escaping keeps characters such as '+' and '@' from breaking the query; null becomes an
      // empty value.
      string license_report_url = $"https://www.vendor.example/licenses/report?email={Uri.EscapeDataString(UiModel.Registration.EmailAddress ?? "")}";
      licenseKeyLabel.Click += (sender, args) =>
      {
        // Shell execution hands the URL to the system's default browser.
        Process.Start(new ProcessStartInfo(license_report_url) { UseShellExecute = true });
      };

      var buyALicenseLabel = new WrappingLinkLabel { Text = LocalizeString("Buy a license"), TextAlignment = TextAlignment.Right };
      // This link listens for MouseUp, while the key link listens for Click, so the store opens
      // when the mouse button is released.
      buyALicenseLabel.MouseUp += (sender, args) =>
      {
        Process.Start(new ProcessStartInfo("https://www.vendor.example/store") { UseShellExecute = true });
      };

      // The three actions are stacked in one block, indented 40 and padded 12 vertically.
      var tableLayout2 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(40, 12) };
      tableLayout2.Rows.Add(new TableRow(new TableCell(enterLicenseKeyButton) { ScaleWidth = false }));
      tableLayout2.Rows.Add(new TableRow(new TableCell(licenseKeyLabel) { ScaleWidth = false }));
      tableLayout2.Rows.Add(new TableRow(new TableCell(buyALicenseLabel) { ScaleWidth = false }));

      var masterTableLayout = new TableLayout { Spacing = new Size(8, 8) };
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout1) { ScaleWidth = false }));
      masterTableLayout.Rows.Add(new TableRow(new TableCell(emailLabel) { ScaleWidth = false }));
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout2) { ScaleWidth = false }));
      // The empty, height-scaling row keeps everything above it packed at the top.
      masterTableLayout.Rows.Add(new TableRow(new TableCell(new Label()) { ScaleWidth = false }) { ScaleHeight = true });
      return masterTableLayout;
    }
  }
}
