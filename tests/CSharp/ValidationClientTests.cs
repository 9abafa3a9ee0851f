/*
 * Walks the validation client's licence wizard on the headless Eto platform, against the licensing
 * server shared by the "Licensing server" collection. RunWizard calls
 * Dialogs.ShowClientLicenseForm on a worker task. It hooks HeadlessPlatform.Showing both to
 * collect message-box texts, shown with no widget, and to pass the wizard form to a test's drive
 * callback. WaitForStep polls the controller's current step by type name. The tests read the
 * server's recorded requests to check the discovery refusal, the expired evaluation key, bad keys
 * that never reach the server, the preselected Zoo host and a refused return validation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Eto.Forms;
using Eto.Headless;
using Rhino.PlugIns;
using ValidationClient;
using ValidationClient.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;
using Xunit;

namespace Tests
{
  [Collection("Licensing server")]
  public class ValidationClientTests
  {
    /// <summary>
    /// Supplied by xUnit for the collection; its Server records each request as a "METHOD path"
    /// line.
    /// </summary>
    readonly LicensingServerFixture _fixture;

    public ValidationClientTests(LicensingServerFixture fixture)
    {
      _fixture = fixture;
      EtoPlatform.Start();
    }

    // A product whose licences float (licence discovery); it gives no key check of its own.
    static LicenseUiModel FloatingLicenseModel() =>
      new LicenseUiModel(new ZooClientParameters { ProductTitle = "Rhino", Capabilities = LicenseCapabilities.FloatingLicenseAssignment });

    // Opens the wizard through Dialogs.ShowClientLicenseForm on a worker thread and runs drive on
    // its window once it shows; answers what ShowClientLicenseForm answered and the message boxes shown.
    static (bool result, List<string> messages) RunWizard(LicenseUiModel model, Action<ValidationWizardForm> drive)
    {
      var messages = new List<string>();
      EventHandler<ShowingEventArgs> showing = (s, e) =>
      {
        // Message texts may be added from a thread other than the test's, so the list is locked.
        if (e.Widget == null) { lock (messages) messages.Add(e.Text); }
        else if (e.Widget is ValidationWizardForm form && model.Controller?.Current?.UiModel == model) drive(form);
      };
      HeadlessPlatform.Showing += showing;
      try
      {
        // The dialog blocks until closed, so it runs on a worker task while drive acts on the form
        // from the Showing handler.
        var result = Task.Run(() => Dialogs.ShowClientLicenseForm(model)).GetAwaiter().GetResult();
        return (result, messages);
      }
      finally
      {
        // Unhooked in finally so a later test's wizard is not driven with this model.
        HeadlessPlatform.Showing -= showing;
      }
    }

    static void WaitForStep(LicenseUiModel model, string step)
    {
      // Polls every 50 ms for up to 60 seconds; the assertion then reports the step actually
      // reached if the deadline passed.
      var deadline = DateTime.UtcNow.AddSeconds(60);
      while (model.Controller.Current?.GetType().Name != step && DateTime.UtcNow < deadline) Thread.Sleep(50);
      Assert.Equal(step, model.Controller.Current?.GetType().Name);
    }

    // The first step: the email, the agreement, Next.
    static void BeginDiscovery(ValidationWizardForm form, string email)
    {
      // The first step must hold exactly one text box and one check box, or Single throws.
      form.Children.OfType<TextBox>().Single().Text = email;
      form.Children.OfType<CheckBox>().Single().Checked = true;
      form.NextButton.PerformClick();
    }

    [Fact]
    public void WizardWalksToTheServersRefusal()
    {
      var model = FloatingLicenseModel();
      var shown = RunWizard(model, form =>
      {
        Assert.Equal("BeginLicenseDiscovery", model.Controller.Current.GetType().Name);
        BeginDiscovery(form, "user@localhost");
        WaitForStep(model, "DiscoveryError");
      });
      Assert.False(shown.result);
      Assert.Equal(LicenseUiModelResult.Undefined, model.Result);
      // The "@" in the email is sent percent-encoded as %40 in the discover query.
      Assert.Contains(_fixture.Server.Requests, r => r.StartsWith("GET /public/user/user@localhost"));
      Assert.Contains(_fixture.Server.Requests, r => r.StartsWith("GET /license/discover?Email=user%40localhost"));
      Assert.False(model.LicenseDiscoveryStatus.Success);
    }

    [Fact]
    public void ExpiredEvaluationKeyTakesTheExpiryPath()
    {
      var model = FloatingLicenseModel();
      // The server answers with this key as an expired evaluation. It is reset in finally so other
      // tests see the normal server.
      _fixture.Server.ExpiredEvaluationKey = "EXPIRED-EVALUATION";
      try
      {
        var shown = RunWizard(model, form =>
        {
          BeginDiscovery(form, "user@localhost");
          WaitForStep(model, "DiscoveryLicenseExpired");
          // The step is current before its content is on the form: wait for its button.
          Button run = null;
          // Waits for the button for up to 60 seconds, checking every 50 ms.
          var deadline = DateTime.UtcNow.AddSeconds(60);
          while ((run = form.Children.OfType<Button>().FirstOrDefault(b => b.Text == "Run Without Saving")) == null && DateTime.UtcNow < deadline) Thread.Sleep(50);
          run.PerformClick();
        });
        Assert.False(shown.result);
      }
      finally
      {
        _fixture.Server.ExpiredEvaluationKey = null;
      }
      // The expired key fails the product's check: viewer mode only, no licence result.
      Assert.Equal(LicenseUiModelResult.Undefined, model.Result);
      // The product check fails on the expired key, yet the key and its Evaluation build type are
      // still kept on the model.
      Assert.True(model.ViewerModeOnly);
      Assert.Equal("EXPIRED-EVALUATION", model.License.Data.ProductLicense);
      Assert.Equal(LicenseBuildType.Evaluation, model.License.Header.BuildType);
    }

    [Fact]
    public void EmptyOrMalformedKeyIsRejected()
    {
      var model = FloatingLicenseModel();
      // An earlier discovery found an unassigned licence without its key: the wizard opens at key entry.
      model.LicenseDiscoveryStatus = new LicenseDiscoveryStatus
      {
        Status = "success",
        Data = new LicenseDiscoveryData { UnassignedLicenseFound = true, UnassignedLicenseDetails = new List<Dictionary<string, string>>() },
      };
      // The request count is taken before the wizard runs; an equal count afterwards shows that
      // neither bad key reached the server.
      var requests = _fixture.Server.Requests.Count;
      var shown = RunWizard(model, form =>
      {
        var key = form.Children.OfType<MaskedTextBox>().Single();
        // Each key, empty or malformed, keeps the wizard on key entry and shows "License is not
        // valid.", giving two such messages.
        foreach (var text in new[] { "", "not a key" })
        {
          key.Text = text;
          form.NextButton.PerformClick();
          Assert.Equal("DiscoveryEnterLicenseKey", model.Controller.Current.GetType().Name);
        }
      });
      Assert.False(shown.result);
      Assert.Equal(2, shown.messages.Count(m => m == "License is not valid."));
      Assert.Equal(requests, _fixture.Server.Requests.Count);
    }

    [Fact]
    public void FoundZooServerStepTakesThePreselectedFirstHost()
    {
      var model = FloatingLicenseModel();
      // srv02 is added before srv01, yet srv01 must be picked, so the choice does not follow
      // insertion order.
      model.LicenseDiscoveryStatus = new LicenseDiscoveryStatus { Data = new LicenseDiscoveryData { ZooHosts = new Dictionary<string, string> { ["srv02"] = "Branch", ["srv01"] = "Main office" } } };
      // The step type is created by reflection with the model as its constructor argument;
      // building its main content sets ZooServerName.
      var step = (BaseValidationStep)Activator.CreateInstance(typeof(LicenseUiModel).Assembly.GetType("ValidationClient.ViewModels.DiscoveryFoundZooServer"), model);
      step.GetMainContent();
      Assert.Equal("srv01", model.ZooServerName);
    }

    [Fact]
    public void ReturnValidationIsRefusedByTheServer()
    {
      // The server refuses, so ReturnValidation returns false after posting to
      // /license/invalidate.
      Assert.False(ApiConnection.ReturnValidation("KEY", "CODE"));
      Assert.Contains("POST /license/invalidate", _fixture.Server.Requests);
    }
  }
}
