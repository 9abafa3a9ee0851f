using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Offline validation: the user opens the validation page shown here on any computer with
  /// internet access and gets a validation code, typed on the next step. The wizard remembers that
  /// a manual validation was begun, so it opens at code entry next time.
  /// </summary>
  class ValidateManually : BaseValidationStep
  {
    public ValidateManually(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Validate Manually");
      Text = LocalizeString("On any computer with internet access, open the address below and follow the instructions to get a validation code for your license.");
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    /// <summary>The page that gives the validation code for this licence key.</summary>
    public string ValidationUrl => "https://www.vendor.example/licenses/validate?key=" + Uri.EscapeDataString(UiModel.License.Data.ProductLicense ?? string.Empty)
                                   + "&email=" + Uri.EscapeDataString(Registration.EmailAddress ?? string.Empty);

    public override Control GetMainContent()
    {
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };
      var url = new TextArea { Text = ValidationUrl, ReadOnly = true, Wrap = true };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(20, 50, 20, 10) };
      layout.Rows.Add(new TableRow(new TableCell(label, true)));
      layout.Rows.Add(new TableRow(new TableCell(url, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override bool OnNextButtonClicked()
    {
      Settings.SaveSetting("ManualValidationInProgress", "1");
      return true;
    }

    public override BaseValidationStep GetNextStep() => new EnterValidationCode(UiModel);
  }
}
