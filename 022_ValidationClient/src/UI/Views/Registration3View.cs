/*
 * Builds the upgrade page: one box for the earlier version's key, whose text goes into the step's
 * Registration as it is typed, with a placeholder while it is empty.
 */
using Eto.Drawing;
using Eto.Forms;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.UI.Views
{
  /// <summary>The last registration page: the previous version's key, for an upgrade.</summary>
  class Registration3View : Panel
  {
    public Registration3View(Registration3 step)
    {
      var upgrade = new TextBox { Text = step.Registration.UpgradeCDKey, PlaceholderText = Rhino.UI.Localization.LocalizeString("Previous version key", -1) };
      upgrade.TextChanged += (sender, args) => step.Registration.UpgradeCDKey = upgrade.Text;

      var table = new ValidatingTableLayout { Padding = new Padding(5), Spacing = new Size(5, 5) };
      // The explanation fills the label column; the empty label keeps the row at two cells like
      // the rows below.
      table.AddRow(new Label { Text = Rhino.UI.Localization.LocalizeString("If this license upgrades an earlier version, enter that version's license key:", -1), Wrap = WrapMode.Word }, new Label());
      table.AddRow(Rhino.UI.Localization.LocalizeString("Previous key:", -1), upgrade);
      table.Rows.Add(null);
      Content = table;
    }
  }
}
