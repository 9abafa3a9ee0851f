/*
 * Asks for a previous-version license key to upgrade the current one. The page shows the discovery
 * status message, the current product key (or a fixed placeholder when empty), and a text box
 * two-way bound to Registration.UpgradeCDKey. OnNextButtonClicked passes the current key and the
 * typed key to VerifyPreviousVersionLicense. On success it pushes DiscoveryValidateLicense and
 * returns true. On failure it shows the returned error, clears the box and returns false.
 * GetMainContent must run before Next, because it creates the text box that the handler clears.
 */
using Eto.Drawing;
using Eto.Forms;
using System;
using System.Diagnostics;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.Views;
using Rhino.Resources;
using Rhino.UI;
using Rhino.Resources.Assets;
using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;

namespace ValidationClient.ViewModels
{
  class DiscoveryPreviousLicenseKey : BaseValidationStep
  {
    public DiscoveryPreviousLicenseKey(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;
    public DiscoveryPreviousLicenseKey(LicenseUiModel uiModel)
      : base(uiModel)
    {
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      Title = LocalizeString("Previous License Key");
      NextButtonText = DefaultNextButtonText;
    }
    public BaseValidationStep NextStep { get; set; }

    public override Control GetMainContent()
    {
      var imageView = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_enterPreviousLicenseKeyPng, new Size(64, 64)) };
      // Any missing link in this chain yields null, which leaves the status label blank instead of
      // throwing.
      var txt = UiModel?.LicenseDiscoveryStatus?.Data?.Message;
      var statusLabel = new Label {Text = txt, Wrap = WrapMode.Word};
      var tableLayout1 = new TableLayout {Spacing = new Size(8, 8), Padding = new Padding(20, 50, 0, 20)};
      tableLayout1.Rows.Add(
        new TableRow(
          new TableCell(imageView) {ScaleWidth = false},
          new TableCell(statusLabel) {ScaleWidth = true}
        )
      );
      // When there is no product key, the placeholder below is shown instead, so the row never
      // appears empty.
      var licenseKey = UiModel?.License.Data.ProductLicense;
      if (string.IsNullOrEmpty(licenseKey))
        licenseKey = "RHXX-XXXX-XXXX-XXXX-XXX";
      var licenseKeyLabel = new Label {Text = licenseKey};

      var licenseKeyIcon = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_previousLicenseArrowPng )};
      m_upgrade_key_textbox = new TextBox {PlaceholderText = LocalizeString("Previous version key")};
      // The binding resolves through the control's data context, typed as this step, so it works
      // only when that context is a DiscoveryPreviousLicenseKey. Typing writes straight into
      // Registration.UpgradeCDKey, which OnNextButtonClicked reads.
      m_upgrade_key_textbox.TextBinding.BindDataContext<DiscoveryPreviousLicenseKey>(r => r.Registration.UpgradeCDKey, (r, val) => r.Registration.UpgradeCDKey = val);
      m_upgrade_key_textbox.Focus();
      var tableLayout2 = new TableLayout {Spacing = new Size(8, 8)};
      // The arrow icon sits left of the input box, both at natural width.
      tableLayout2.Rows.Add(new TableRow(new TableCell(licenseKeyIcon) {ScaleWidth = false}, new TableCell(m_upgrade_key_textbox) {ScaleWidth = false}));

      var licenseKeyLabel2 = new WrappingLinkLabel { Text = LocalizeString("Find my license key"), TextAlignment = TextAlignment.Right };
      // The email is escaped for the query string; null becomes empty.
      string license_report_url = $"https://www.vendor.example/licenses/report?email={Uri.EscapeDataString(UiModel.Registration.EmailAddress ?? "")}";
      licenseKeyLabel2.Click += (sender, args) =>
      {
        Process.Start(new ProcessStartInfo(license_report_url) { UseShellExecute = true });
      };

      // The input row and the "Find my license key" link are grouped with a 2 left inset.
      var tableLayout0 = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(2, 0, 0, 0) };
      tableLayout0.Rows.Add(new TableRow(new TableCell(tableLayout2) { ScaleWidth = false }));
      tableLayout0.Rows.Add(new TableRow(new TableCell(licenseKeyLabel2) { ScaleWidth = false }));

      // The current key sits above the input group, indented 20, so the old-to-new key pair reads
      // top to bottom.
      var tableLayout = new TableLayout {Spacing = new Size(8, 8), Padding = new Padding(20, 0, 0, 0)};
      tableLayout.Rows.Add(
        new TableRow(
          new TableCell(licenseKeyLabel) {ScaleWidth = false}
        )
      );
      tableLayout.Rows.Add(new TableRow(new TableCell(tableLayout0) { ScaleWidth = false }));
      var masterTableLayout = new TableLayout {Spacing = new Size(8, 8)};
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout1) {ScaleWidth = false}));
      masterTableLayout.Rows.Add(new TableRow(new TableCell(tableLayout) {ScaleWidth = false}));
      // The filler row takes the remaining height so the content stays at the top.
      masterTableLayout.Rows.Add(new TableRow(new TableCell(new Label()) {ScaleWidth = false})
        {ScaleHeight = true});
      return masterTableLayout;
    }

    /// <summary>
    /// The text box is kept as a field so OnNextButtonClicked can clear it after a failed check. It
    /// is assigned only in GetMainContent.
    /// </summary>
    TextBox m_upgrade_key_textbox;
    public override bool OnNextButtonClicked()
    {
      // Verification compares the current product key with the typed previous-version key. On
      // failure the out error holds the message shown below.
      if (UiModel.ZooClientParameters.VerifyPreviousVersionLicense(UiModel.License.Data.ProductLicense, Registration.UpgradeCDKey, out string error))
      {
        // On success the next page is pushed, and the return value reports that the check passed.
        Controller.Push(new DiscoveryValidateLicense(UiModel, true));
        return true;
      }
      MessageBox.Show(Application.Instance.MainForm, error, MessageBoxType.Error);
      // Clearing the box lets the user retype. Through the two-way binding, this also empties
      // Registration.UpgradeCDKey.
      m_upgrade_key_textbox.Text = "";
      return false;
    }
  }
}
