/*
 * Two text boxes bind straight to the shared registration model, so typing changes
 * UiModel.Registration at once. Next validates with the registration's own check, copies the
 * trimmed address into the licence data, writes the registration settings and then hands the
 * controller NextStep.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step asking for the email address the licence is registered to, typed twice; Next checks the
  /// two match, saves the address and goes on to NextStep.
  /// </summary>
  class EnterEmail : BaseValidationStep
  {
    /// <summary>
    /// Lets the caller choose where the step goes after a valid address; the one-argument
    /// constructor leaves NextStep null.
    /// </summary>
    public EnterEmail(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public EnterEmail(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Enter Your Email");
      Text = LocalizeString("Enter the email address your license is registered to:");
      NextButtonText = DefaultNextButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_emailPng, new Size(64, 64)) };
      var label = new Label { Text = Text, Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), TextAlignment = MessageTextAlignment };

      var email = new TextBox { PlaceholderText = LocalizeString("you@example.com") };
      // These bindings resolve against the control's data context, which must be an EnterEmail for
      // them to read or write Registration.
      email.TextBinding.BindDataContext<EnterEmail>(s => s.Registration.EmailAddress, (s, val) => s.Registration.EmailAddress = val);
      var confirm = new TextBox { PlaceholderText = LocalizeString("Confirm email") };
      confirm.TextBinding.BindDataContext<EnterEmail>(s => s.Registration.ConfirmEmailAddress, (s, val) => s.Registration.ConfirmEmailAddress = val);

      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(30, 50, 30, 10) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      layout.Rows.Add(new TableRow(new TableCell(new Label()), new TableCell(email, true)));
      layout.Rows.Add(new TableRow(new TableCell(new Label()), new TableCell(confirm, true)));
      layout.Rows.Add(new TableRow { ScaleHeight = true });
      return layout;
    }

    public override bool OnNextButtonClicked()
    {
      if (!Registration.EmailAddressesMatchAndAreNotEmpty(out string reason))
      {
        MessageBox.Show(reason, string.Empty, MessageBoxType.Information);
        return false;
      }
      // Only the licence copy is trimmed; Save stores EmailAddress as typed.
      UiModel.License.Data.RegisteredEmail = Registration.EmailAddress.Trim();
      Registration.Save();
      return true;
    }

    public override BaseValidationStep GetNextStep() => NextStep;
  }
}
