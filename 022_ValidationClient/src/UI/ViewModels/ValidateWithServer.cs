/*
 * When shown, the step posts the key, the registration fields and the device identity to the
 * licensing API off the UI thread, then branches on the answer. A 200 reply's ValidationCode goes
 * through the product's key check; success stores the licence data and closes with
 * ValidateSucceeded. A refused code, an error body or a thrown exception each push a different
 * follow-up step onto the controller.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Runtime;
using ValidationClient.UI.Models;
using ZooCommon;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Step that sends the licence key and the registration to the licensing service. The service
  /// answers a validation code, which the product's own key check must accept before the wizard
  /// closes with ValidateSucceeded; a refusal shows why (a key held in an online account has its own
  /// step), and no answer shows the connection step.
  /// </summary>
  class ValidateWithServer : BaseValidationStep
  {
    public ValidateWithServer(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = LocalizeString("Validating Your License");
      Text = LocalizeString("Please wait...");
      // Next is hidden because every outcome of OnShown pushes a step or closes the wizard.
      NextButtonText = string.Empty;
    }

    public override async void OnShown()
    {
      // Null registration fields become empty strings, so every form value is a string.
      var data = new Dictionary<string, string>
      {
        { "CDKey", UiModel.License.Data.ProductLicense ?? string.Empty },
        { "Email", Registration.EmailAddress ?? string.Empty },
        { "Name", Registration.Name ?? string.Empty },
        { "Organization", Registration.Organization ?? string.Empty },
        { "ProductId", UiModel.ZooClientParameters.ProductGuid.ToString() },
        { "DeviceName", HostUtils.DeviceName },
        { "DeviceId", HostUtils.DeviceId.ToString() },
      };

      (HttpStatusCode statusCode, string content) response;
      try
      {
        // Task.Run keeps the post off the UI thread, so the progress bar keeps animating while it
        // waits.
        response = await Task.Run(() => ApiConnection.Post("/license/validate", data));
      }
      catch (Exception exception)
      {
        // Any exception from the request, not only a network error, is treated as the server being
        // unreachable.
        var failure = NetworkFailure.FromException(exception);
        Util.Log("ValidateWithServer failed ({0})\n{1}", failure.Fault, failure.Details);
        Controller.Push(new ServerNotFoundStep(UiModel));
        return;
      }

      if (response.statusCode == HttpStatusCode.OK)
      {
        string code = null;
        // A body that is not JSON, is not an object, or lacks ValidationCode leaves code null; the
        // key check then decides, and it refuses a null code once the grace period has ended.
        try { code = (string)JObject.Parse(response.content ?? string.Empty)["ValidationCode"]; }
        catch (JsonException) { }
        var now = Time.NtpDateTimeNow();
        if (UiModel.ZooClientParameters.VerifyLicenseKey(UiModel.License.Data.ProductLicense, code, now, UiModel.License.IsLicenseValidationGracePeriodExpired(now), out var license_data) == ValidateResult.Success)
        {
          UiModel.SetLicenseData(license_data);
          UiModel.License.DateValidated = now;
          UiModel.Result = LicenseUiModelResult.ValidateSucceeded;
          Controller.Close();
          return;
        }
        // A 200 reply whose code the product rejects is shown as a validation failure, with no
        // account hints.
        Controller.Push(new ValidationFailedViewModelBase(UiModel, new ValidationErrorResponse { message = LocalizeString("The validation code is not valid.") }));
        return;
      }

      ValidationErrorResponse error = null;
      try { error = JsonConvert.DeserializeObject<ValidationErrorResponse>(response.content ?? string.Empty); }
      catch (JsonException) { }
      // An unparsable or empty body yields an empty response, so a 403 reply with no message reads
      // "The license server answered 403."
      error = error ?? new ValidationErrorResponse();
      if (string.IsNullOrEmpty(error.message))
        error.message = string.Format(LocalizeString("The license server answered {0}."), (int)response.statusCode);

      // Either the account flag or an email hint routes to the online-account step; otherwise the
      // generic failure step shows the message.
      if (error.email_has_license_in_cloud_zoo || !string.IsNullOrEmpty(error.existing_email_hint))
        Controller.Push(new LicenseInCloudZoo(UiModel, error));
      else
        Controller.Push(new ValidationFailedViewModelBase(UiModel, error));
    }

    public override Control GetMainContent()
    {
      var image = new ImageView { Image = Icons.TryGet(ResourceIds.LicenseDiscovery_readyToValidatePng, new Size(64, 64)) };
      var label = new Label { Text = Text, TextAlignment = MessageTextAlignment };
      var layout = new TableLayout { Spacing = new Size(8, 8), Padding = new Padding(60, 50, 0, 20) };
      layout.Rows.Add(new TableRow(new TableCell(image), new TableCell(label, true)));
      return new TableLayout(new TableRow(layout), null, new TableRow(new ProgressBar { Indeterminate = true })) { Spacing = new Size(8, 8) };
    }
  }
}
