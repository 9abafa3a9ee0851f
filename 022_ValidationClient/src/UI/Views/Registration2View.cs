/*
 * Builds the page where the email address is typed twice; each box writes its text into the step's
 * Registration as it changes, so the model holds what is on screen.
 */
using Eto.Drawing;
using Eto.Forms;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.UI.Views
{
  /// <summary>The second registration page: the email address the licence is registered to, typed twice.</summary>
  class Registration2View : Panel
  {
    public Registration2View(Registration2 step)
    {
      var email = new TextBox { Text = step.Registration.EmailAddress };
      email.TextChanged += (sender, args) => step.Registration.EmailAddress = email.Text;
      var confirm = new TextBox { Text = step.Registration.ConfirmEmailAddress };
      confirm.TextChanged += (sender, args) => step.Registration.ConfirmEmailAddress = confirm.Text;

      var table = new ValidatingTableLayout { Padding = new Padding(5), Spacing = new Size(5, 5) };
      table.AddRow(Rhino.UI.Localization.LocalizeString("Email:", -1), email);
      table.AddRow(Rhino.UI.Localization.LocalizeString("Confirm email:", -1), confirm);
      // The empty final row takes the spare height, keeping both fields at the top.
      table.Rows.Add(null);
      Content = table;
    }
  }
}
