/*
 * First step of license discovery. It asks for an email address and agreement to the license
 * terms, then hands off to a following step. The email box is bound to Email on the data context,
 * and the two links push an HTML view of the agreement or the privacy policy onto the controller.
 * Changing the agreement checkbox clears earlier key data and blanks Next while unchecked.
 * OnNextButtonClicked returns false to keep the user here when the address is rejected, and
 * GetNextStep supplies the next step.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources.Assets;
using Rhino.Resources;
using Rhino.UI;

using ValidationClient.Views;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Models;

using Icons = Rhino.Resources.Assets.Rhino.Eto.Icons;

// ReSharper disable once CheckNamespace
namespace ValidationClient.ViewModels
{
  class BeginLicenseDiscovery : BaseValidationStep
  {
    /// <summary>
    /// Runs the one-argument constructor first, then records the step that GetNextStep will return.
    /// </summary>
    public BeginLicenseDiscovery(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel)
    {
      NextStep = nextStep;
    }

    public BeginLicenseDiscovery(LicenseUiModel uiModel) : base(uiModel)
    {
      ShowDiscoveryModeOptions = true;
      Title = Localization.LocalizeString("Welcome to Rhino", 516);

      // Unless CalledFromZoo is set, any remembered address is cleared so both email fields start
      // empty.
      if (!uiModel.CalledFromZoo)
      {
        uiModel.Registration.EmailAddress = "";
        uiModel.Registration.ConfirmEmailAddress = "";
      }

      LinkText = Localization.LocalizeString("Options", 517);
    }

    public BaseValidationStep NextStep
    {
      get;
      set;
    }

    public override Control GetMainContent()
    {
      var email_text_box = new TextBox();
      email_text_box.BindDataContext(c => c.Text, (BeginLicenseDiscovery s) => s.Email);
      email_text_box.PlaceholderText = Localization.LocalizeString("you@example.com", 518);
      email_text_box.KeyDown += Email_text_box_KeyDown;
      // Focus is requested now and again in Shown, once the box is on screen.
      email_text_box.Focus();
      email_text_box.Shown += (object sender, EventArgs args) =>
      {
        email_text_box.Focus();
      };

      var lbl_ico_enter_email = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_emailPng, new Size(64, 64)),
      };

      var lbl_enter_email = new Label
      {
        Text = Localization.LocalizeString("Enter your email to get started:", 519),
        TextAlignment = MessageTextAlignment,
        Font = Fonts.HeadingFont.ToEto(),
      };

      var tbl_description = new TableLayout
      {
        Spacing = new Size(8, 8),
        Padding = new Padding(0, 50, 0, 20)
      };

      // Empty scaling cells on both sides absorb extra width and keep the icon and prompt centred.
      tbl_description.Rows.Add(new TableRow(
        new TableCell(new Label(), true),
        new TableCell(lbl_ico_enter_email),
        new TableCell(lbl_enter_email),
        new TableCell(new Label(), true)
        ));

      float text_width = lbl_enter_email.Font.MeasureString(lbl_enter_email.Text).Width;

      // Limits the prompt to the width left beside the icon. Example: a table 500 wide with
      // horizontal padding 0, minus the 64-pixel icon and three 8-pixel gaps between four cells,
      // gives 412. Text measuring 450 gets width 412; text measuring 300 gets -1, its natural
      // size.
      tbl_description.SizeChanged += (object sender, EventArgs args) =>
      {
        int width_without_icon = tbl_description.Width - tbl_description.Padding.Horizontal - 64 - 3 * (int)(tbl_description.Spacing.Width);

        // Non-positive widths, as in a table not yet laid out or very narrow, leave the label as
        // it is.
        if (width_without_icon > 0)
        {
          lbl_enter_email.Width = text_width > width_without_icon ? width_without_icon : -1;
        }
      };

      var tbl_email = new TableLayout
      {
        Padding = new Padding(60, 0, 60, 0)
      };

      tbl_email.Rows.Add(new TableRow(new TableCell(email_text_box)));

      var chk_i_agree = new CheckBox { Text = Localization.LocalizeString("I have read and agree to: ", 502) };
      chk_i_agree.CheckedChanged += I_agree_checkbox_CheckedChanged;
      // Starts checked when the agreements need not be shown and unchecked when they must.
      chk_i_agree.Checked = !UiModel.ShowEulaAgreements;

      var link_eula = new WrappingLinkLabel { Text = Localization.LocalizeString("1. Rhino End User License Agreement", 506), TextAlignment = TextAlignment.Left };
      link_eula.Click += OnEulaLinkClicked;

      var link_privacy_policy = new WrappingLinkLabel { Text = Localization.LocalizeString("2. The TelteRa Privacy Policy", 507), TextAlignment = TextAlignment.Left };
      link_privacy_policy.Click += OnPrivacyPolicyClicked;

      var tbl_eulas = new TableLayout
      {
        Spacing = new Size(8, 10),
        Padding = new Padding(60, 20, 0, 0)
      };

      tbl_eulas.Rows.Add(new TableRow(new TableCell(chk_i_agree)));
      tbl_eulas.Rows.Add(new TableRow(new TableCell(link_eula)));
      tbl_eulas.Rows.Add(new TableRow(new TableCell(link_privacy_policy)));

      var tbl_content = new TableLayout
      {
        Spacing = new Size(8, 8)
      };

      tbl_content.Rows.Add(new TableRow(new TableCell(tbl_description)));
      tbl_content.Rows.Add(new TableRow(new TableCell(tbl_email)));
      tbl_content.Rows.Add(new TableRow(new TableCell(tbl_eulas)));
      tbl_content.Rows.Add(new TableRow(new TableCell(new Label())) { ScaleHeight = true });
      return tbl_content;
    }

    private void Email_text_box_KeyDown(object sender, KeyEventArgs e)
    {
      // Marks this one key code as handled so the text box does not act on it.
      if (e.Key == (Keys)66)
      {
        e.Handled = true;
      }
    }

    void OnEulaLinkClicked(object sender, EventArgs e)
    {
      Controller.Push(new HtmlViewModel(UiModel, "EULA", string.Format("https://www.product.example/{0}/eula-plain/", 9)));
    }

    void OnPrivacyPolicyClicked(object sender, EventArgs e)
    {
      Controller.Push(new HtmlViewModel(UiModel, "Privacy Policy", "https://www.product.example/new-source/privacy-plain/"));
    }

    /// <summary>
    /// Any change resets offline validation and clears the product, previous-version and upgrade
    /// keys, so discovery restarts from the email alone. A null Checked counts as unchecked.
    /// Unchecked keeps ShowEulaAgreements true and sets the Next button text to empty.
    /// </summary>
    void I_agree_checkbox_CheckedChanged(object sender, EventArgs e)
    {
      var checkbox = sender as CheckBox;
      if (checkbox == null)
      {
        return;
      }

      UiModel.ValidateOffline = false;
      UiModel.License.Data.ProductLicense = string.Empty;
      UiModel.License.Data.PreviousVersionLicense = string.Empty;
      UiModel.Registration.UpgradeCDKey = string.Empty;
      UiModel.License.Data.RegisteredEmail = UiModel.Registration.EmailAddress;
      UiModel.ShowEulaAgreements = !checkbox.Checked ?? false;

      AgreesToEula = checkbox.Checked ?? false;
      NextButtonText = (checkbox.Checked ?? false) ? DefaultNextButtonText : string.Empty;
    }

    public override bool OnNextButtonClicked()
    {
      // Only one email box is shown, so the confirm field is filled from it and the match check
      // then rules on that single address.
      Registration.ConfirmEmailAddress = Registration.EmailAddress;

      string reason_msg;
      if (!Registration.EmailAddressesMatchAndAreNotEmpty(out reason_msg))
      {
        MessageBox.Show(Application.Instance.MainForm, reason_msg, MessageBoxType.Information);
        // Returning false keeps the user on this step after the reason is shown.
        return false;
      }

      UiModel.License.Data.RegisteredEmail = UiModel.Registration.EmailAddress;
      // The accepted address becomes the license's registered email, and the registration is saved
      // before moving on.
      UiModel.Registration.Save();

      return true;
    }

    public override BaseValidationStep GetNextStep()
    {
      // Uses the step given to the constructor if there is one; otherwise starts license
      // validation with a new DiscoveryValidateLicense.
      return NextStep ?? new DiscoveryValidateLicense(UiModel, false);
    }
  }
}
