/*
 * Panel for the wizard step where the user types a license key. The masked box is bound to the
 * model's ProductLicense, so each edit goes straight into the license data. When the step calls
 * Validate, the table's own validators run first, then ZooClientParameters.VerifyLicenseKey. A key
 * that passes is stored in the model along with the product GUID, registration owner and
 * organization, and the local host name.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;

using Eto.Forms;

using Rhino.PlugIns;
using Rhino.UI;

using ValidationClient.UI.ViewModels;
using ValidationClient.Views;
using ZooCommon;

namespace ValidationClient.UI.Views
{
  class EnterLicenseKeyView : Panel
  {
    private readonly EnterLicenseKey m_step;
    private readonly ValidatingTableLayout m_table;

    public EnterLicenseKeyView(EnterLicenseKey step)
    {
      m_step = step;
      m_step.UiModel.Registration.Load(); // auto-populate registration if previously cached
      var licenseKeyTextBox = new MaskedTextBox()
        .BindText(m_step, baseValidationStep => baseValidationStep.UiModel.License.Data.ProductLicense,
          (baseValidationStep, val) => baseValidationStep.UiModel.License.Data.ProductLicense = val);

      // With no configured mask the box accepts free text; otherwise FixedMaskedTextProvider
      // enforces the mask.
      licenseKeyTextBox.Provider =
        string.IsNullOrWhiteSpace(m_step.UiModel.ZooClientParameters.LicenseEntryTextMask)
          ? null
          : new FixedMaskedTextProvider(m_step.UiModel.ZooClientParameters.LicenseEntryTextMask, null, true, false);

      licenseKeyTextBox.TextChanging += licenseKeyTextChanging;

      // After discovery finds an unassigned license, ProductLicense may already hold the
      // discovered key, and it is shown here.
      if (m_step.UiModel.LicenseDiscoveryStatus != null && m_step.UiModel.LicenseDiscoveryStatus.Data.UnassignedLicenseFound)
      {
        var data = step.UiModel.License.Data.ProductLicense;
        if (!string.IsNullOrEmpty(data))
        {
          licenseKeyTextBox.Text = data;
        }
      }

      

      var helpLink = new WrappingLinkLabel
      {
        Text = $"{Localization.LocalizeString("Find my license key", 593)}",
        TextAlignment = TextAlignment.Center
      };

      // The link is built once with the email as it is when the view is created; later edits to
      // the email do not change it.
      string license_report_url = $"https://www.licensing.example/licenses/report?email={m_step.UiModel.Registration.EmailAddress}";
      helpLink.Click += (sender, args) =>
      {
        Process.Start(new ProcessStartInfo(license_report_url) { UseShellExecute = true });
      };


      var licenseHeader = Localization.LocalizeString("License Key:", 458);
      m_table = new ValidatingTableLayout
      {
        Padding = new Eto.Drawing.Padding(5),
        Spacing = new Eto.Drawing.Size(5, 5)
      };
      m_table.AddRow(licenseHeader, licenseKeyTextBox);
      m_table.AddRow(new Label(), helpLink);

      // this line in the the designer, this seems to force the entire scrollable 
      // area to the bottom, but by adding it dynamically in code, it centers the
      // content properly for some unknown reason.
      m_table.Rows.Add(null);
      Content = new Scrollable
      {
        Border = BorderType.None,
        Content = m_table
      };
    }

    /// <summary>
    /// Only user edits are checked. If the inserted text length plus the caret index exceeds the
    /// mask length (31 when no mask is set), the box's whole text is replaced by the trimmed
    /// inserted text and the original edit is cancelled. For example, with a 29-character mask,
    /// pasting a 30-character key at caret 0 gives 30 &gt; 29, so the pasted key replaces the
    /// contents.
    /// </summary>
    private void licenseKeyTextChanging(object sender, TextChangingEventArgs e)
    {
      if (!(sender is MaskedTextBox maskedTextBox)) return;     
      if (e == null) return;

      var maxMaskLength = 31;
      if (m_step.UiModel?.ZooClientParameters?.LicenseEntryTextMask !=null)
      {
        maxMaskLength = m_step.UiModel.ZooClientParameters.LicenseEntryTextMask.Length;
      }      

      if (!e.FromUser || e.Text.Length + maskedTextBox.CaretIndex <= maxMaskLength)
        return;

      maskedTextBox.Text = e.Text.Trim();
      e.Cancel = true;       
    }
    /// <summary>
    /// Table validation failures and Error return false silently; Invalid shows a message first. OK
    /// copies the verified data into the model. A result outside these three cases returns true
    /// with the model unchanged.
    /// </summary>
    public bool Validate()
    {
      if (!m_table.Validate())
        return false;

      LicenseData license_data;
      ValidateResult vr = m_step.UiModel.ZooClientParameters.VerifyLicenseKey(
        m_step.UiModel.License.Data.ProductLicense, null, DateTime.MinValue,
        m_step.UiModel.License.IsLicenseValidationGracePeriodExpired(ZooCommon.Time.NtpDateTimeNow()),
        out license_data);

      switch (vr)
      {
        case ValidateResult.Error:
          return false;

        case ValidateResult.Invalid:
          MessageBox.Show("License is not valid.", string.Empty);
          return false;

        case ValidateResult.OK:
          m_step.UiModel.SetLicenseData(license_data);
          // These are the same owner fields the discovery path in ShowClientLicenseForm fills, so
          // both routes leave the license in the same shape.
          m_step.UiModel.License.Header.PluginId = m_step.UiModel.ZooClientParameters.ProductGuid;
          m_step.UiModel.License.Data.RegisteredOwner = m_step.UiModel.Registration.Name;
          m_step.UiModel.License.Data.RegisteredOrganization = m_step.UiModel.Registration.Organization;
          m_step.UiModel.License.Owner = ZooClientSettings.LocalHostName();
          m_step.UiModel.License.CopyPluginLicenseData(license_data, m_step.UiModel.ZooClientParameters);
          break;
      }

      return true;
    }
  }
}
