// 022, the validation wizard: the product asks for a licence through the wizard; the user gives
// an email address and goes on to licence discovery.
using System;
using System.Linq;
using System.Threading;
using Eto.Forms;
using Eto.Headless;
using Rhino.PlugIns;
using ValidationClient;
using ValidationClient.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.Views;

namespace Examples
{
  static class WizardExample
  {
    public static void Run()
    {
      using (var server = new LicensingServer.RefusingServer().Start())
      {
        Environment.SetEnvironmentVariable(TelteRa.Network.Proxy.ServerSetting, server.Url);
        HeadlessPlatform.Start();
        var model = new LicenseUiModel(new ZooClientParameters { ProductTitle = "Rhino", Capabilities = LicenseCapabilities.FloatingLicenseAssignment });
        // The user's part, on the wizard's first step: the email, the agreement, Next; then the
        // wizard asks the licensing server and shows its answer (a refusal shows the error step).
        HeadlessPlatform.Showing += (s, e) =>
        {
          if (!(e.Widget is ValidationWizardForm form) || model.Controller?.Current?.UiModel != model) return;
          form.Children.OfType<TextBox>().Single().Text = "user@localhost";
          form.Children.OfType<CheckBox>().Single().Checked = true;
          form.NextButton.PerformClick();
          for (int i = 0; i < 600 && model.Controller.Current?.GetType().Name != "DiscoveryError"; i++) Thread.Sleep(50);
        };

        bool licensed = Dialogs.ShowClientLicenseForm(model);

        Console.WriteLine($"Licensed: {licensed}; wizard step: {model.Controller.Current?.GetType().Name}; result: {model.Result}");
        var discovery = model.LicenseDiscoveryStatus;
        Console.WriteLine($"Licence discovery succeeded: {discovery?.Success} (status: {discovery?.Status})");
      }
    }
  }
}
