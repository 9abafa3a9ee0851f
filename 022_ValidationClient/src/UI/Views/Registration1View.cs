/*
 * Builds the first registration page, where each keystroke is written straight into the step's
 * Registration and a validator keeps the name from being left blank.
 */
using Eto.Drawing;
using Eto.Forms;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.UI.Views
{
  /// <summary>The first registration page: the owner's name (needed) and organization.</summary>
  class Registration1View : Panel
  {
    readonly ValidatingTableLayout m_table;

    public Registration1View(Registration1 step)
    {
      // Loading first lets both boxes open with the stored name and organization.
      step.Registration.Load();
      var name = new TextBox { Text = step.Registration.Name };
      name.TextChanged += (sender, args) => step.Registration.Name = name.Text;
      var organization = new TextBox { Text = step.Registration.Organization };
      organization.TextChanged += (sender, args) => step.Registration.Organization = organization.Text;
      var name_error = new Label { Text = Rhino.UI.Localization.LocalizeString("Please enter your name.", -1), TextColor = Colors.Red, Visible = false };

      m_table = new ValidatingTableLayout { Padding = new Padding(5), Spacing = new Size(5, 5) };
      m_table.AddRow(Rhino.UI.Localization.LocalizeString("Name:", -1), name);
      m_table.AddRow(new Label(), name_error);
      m_table.AddRow(Rhino.UI.Localization.LocalizeString("Organization:", -1), organization);
      m_table.Rows.Add(null);
      // The check reads the model, not the box, and treats whitespace as empty, so a name of only
      // spaces fails and shows the red message until a letter is typed and the table is validated
      // again.
      m_table.AddValidator(new ControlValidator
      {
        Target = name,
        Validate = () => !string.IsNullOrWhiteSpace(step.Registration.Name),
        Valid = () => name_error.Visible = false,
        Invalid = () => name_error.Visible = true,
      });
      Content = m_table;
    }

    public bool Validate() => m_table.Validate();
  }
}
