using Eto.Drawing;
using Eto.Forms;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.ViewModels.CommandHelpers;

namespace ValidationClient.UI.Views
{
  /// <summary>
  /// The choice of licence: Next uses a Rhino Account (the step's own Next); the buttons enter a key
  /// or choose a LAN Zoo server.
  /// </summary>
  class SelectLicenseTypeView : Panel
  {
    public SelectLicenseTypeView(SelectLicense step)
    {
      var account = new Label { Text = Rhino.UI.Localization.LocalizeString("Click Next to use the license in your Rhino Account, or:", -1), Wrap = WrapMode.Word };
      var enter_key = new Button
      {
        Text = Rhino.UI.Localization.LocalizeString("Enter a license key", -1),
        Command = new PushStepCommand(step, () => new EnterLicenseKey(step.UiModel)),
      };
      var zoo = new Button
      {
        Text = Rhino.UI.Localization.LocalizeString("Use a LAN Zoo server", -1),
        Command = new PushStepCommand(step, () => new SetZooServer(step.UiModel)),
      };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(40, 50, 40, 10) };
      layout.Rows.Add(account);
      layout.Rows.Add(enter_key);
      layout.Rows.Add(zoo);
      layout.Rows.Add(null);
      Content = layout;
    }
  }
}
