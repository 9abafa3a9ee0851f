using Eto.Drawing;
using Eto.Forms;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;

namespace ValidationClient.UI.Views
{
  /// <summary>
  /// Where the licence goes: into the user's Rhino Account (it then floats between computers), or
  /// onto this computer only, which saves the registration and closes the wizard with the
  /// standalone result.
  /// </summary>
  class OfferRhinoAccountView : Panel
  {
    public OfferRhinoAccountView(OfferRhinoAccount step)
    {
      var to_account = new Button { Text = Rhino.UI.Localization.LocalizeString("Add to my Rhino Account", -1) };
      to_account.Click += (sender, args) => step.Controller.Push(new RhinoAccountsNetworkActivityStep(step.UiModel));
      var standalone = new Button { Text = Rhino.UI.Localization.LocalizeString("Use on this computer only", -1) };
      standalone.Click += (sender, args) =>
      {
        step.UiModel.Registration.Save();
        step.UiModel.Result = LicenseUiModelResult.Standalone;
        step.Controller.Close();
      };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(40, 50, 40, 10) };
      layout.Rows.Add(to_account);
      layout.Rows.Add(standalone);
      layout.Rows.Add(null);
      Content = layout;
    }
  }
}
