/*
 * The key being validated is shown read-only from the licence data, and the code box binds to
 * ValidationCode. Next checks the trimmed code against the key using network-synced time. Only on
 * success does it store the product's licence data, stamp the validation date, clear the
 * in-progress setting and close with ValidateManually.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.PlugIns;
using Rhino.UI;
using ValidationClient.UI.Models;
using ZooCommon;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step where the user types the validation code of a manual validation. The product's own key
  /// check decides: only a code it accepts for the key ends the manual validation and closes the
  /// wizard with ValidateManually.
  /// </summary>
  class EnterValidationCode : BaseValidationStep
  {
    /// <summary>
    /// Starts empty rather than null, so the bound text box and the whitespace check below see a
    /// string.
    /// </summary>
    string m_validation_code = string.Empty;

    public EnterValidationCode(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Enter Validation Code");
      Text = LocalizeString("Type the validation code you were given for your license:");
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    public string ValidationCode
    {
      get => m_validation_code;
      set { m_validation_code = value; RaisePropertyChanged(); }
    }

    public override Control GetMainContent()
    {
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var key = new Label { Text = UiModel.License.Data.ProductLicense ?? string.Empty };
      var code = new TextBox();
      code.TextBinding.BindDataContext<EnterValidationCode>(s => s.ValidationCode, (s, val) => s.ValidationCode = val);
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(label, true)));
      layout.Rows.Add(new TableRow(new TableCell(key, true)));
      layout.Rows.Add(new TableRow(new TableCell(code, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override bool OnNextButtonClicked()
    {
      // One timestamp serves the grace-period test, the key check and DateValidated, so all three
      // agree.
      var now = Time.NtpDateTimeNow();
      var result = UiModel.ZooClientParameters.VerifyLicenseKey(UiModel.License.Data.ProductLicense, ValidationCode?.Trim(), now,
        UiModel.License.IsLicenseValidationGracePeriodExpired(now), out var license_data);
      // The product check alone demands a code only once the grace period has ended; the
      // whitespace test requires one always, so a blank entry such as "  " is refused even while
      // the grace period runs.
      if (result != ValidateResult.Success || string.IsNullOrWhiteSpace(ValidationCode))
      {
        MessageBox.Show(LocalizeString("The validation code is not valid."), string.Empty, MessageBoxType.Information);
        return false;
      }
      UiModel.SetLicenseData(license_data);
      UiModel.License.DateValidated = now;
      // Cleared only after success, so a refused code leaves the manual validation marked as
      // begun.
      Settings.DeleteSetting("ManualValidationInProgress");
      UiModel.Result = LicenseUiModelResult.ValidateManually;
      Controller.Close();
      return true;
    }
  }
}
