/*
 * Runs license discovery when the step is shown and picks the next wizard step from the result,
 * with this page showing a searching image and an indeterminate progress bar meanwhile. OnShown
 * checks the email match, fetches user parameters, then creates the discovery status. Each
 * blocking call runs through Task.Run, and each result is stored on the shared UiModel that later
 * steps read. A non-null successful status is routed by its Status code to one of many steps. Null
 * results and exceptions go through HandleDiscoveryFailure, which may run network diagnostics and
 * retry by pushing a fresh instance of this step. UiModel.DiscoveryRetries counts those retries
 * across instances.
 */
using Rhino;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.UI;
using System;
using System.Linq;
using System.Threading.Tasks;
using ValidationClient.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;
using ZooCommon;

namespace ValidationClient.ViewModels
{
  class DiscoveryValidateLicense : BaseValidationStep
  {
    /// <summary>
    /// Allows three attempts in all. Tracing HandleDiscoveryFailure with reachable endpoints:
    /// retries 0 becomes 1, then 1 becomes 2, then 2 &lt; 2 fails, the counter resets to 0 and the
    /// error step is shown.
    /// </summary>
    const int MaxDiscoveryRetries = 2; // in addition to first try
    /// <summary>
    /// Only the first attempt can ask for the previous license key; the retries pushed by
    /// HandleDiscoveryFailure always pass false.
    /// </summary>
    readonly bool m_include_previous_license_key;

    public DiscoveryValidateLicense(LicenseUiModel uiModel, bool includePreviousLicense) : base(uiModel)
    {
      Title = Rhino.UI.Localization.LocalizeString("Discovering Your Licenses", 586);
      Text = Rhino.UI.Localization.LocalizeString("Please wait...", 28);
      m_include_previous_license_key = includePreviousLicense;
    }

    /// <summary>
    /// Because this is async void, the catch below is where failures from the awaited work are
    /// turned into a failure step.
    /// </summary>
    public async override void OnShown()
    {
      try
      {
        // Do we have the right email address
        var valid_email = await Task.Run(() =>
        {
          // The failure message is discarded; only the boolean decides the route.
          return UiModel.Registration.EmailAddressesMatchAndAreNotEmpty(out string failure_message);
        });
        if (!valid_email)
        {
          UiModel.ShowEulaAgreements = true;
          AgreesToEula = false;
          // Setting the counter to its maximum means a later HandleDiscoveryFailure that sees this
          // UiModel, before the counter is reset, will show the error instead of retrying.
          UiModel.DiscoveryRetries = MaxDiscoveryRetries;
          Controller.Push(new BeginLicenseDiscovery(UiModel));
          return;
        }

        // Assigned inside the background lambda through the out parameter and read only after the
        // await. The same variable is reused by the second discovery call.
        NetworkFailure failure_reason = null;
        // Cleared up front so a message from an earlier attempt is not shown after this one.
        UiModel.ErrorMessage = string.Empty;
        var user_parameters = await Task.Run(() =>
        {
          return LicenseDiscovery.GetUserParameters(UiModel, out failure_reason);
        });

        // Verifies the email address and serial number match our records
        if (null == user_parameters)
        {
          // The email is checked again on this thread. On a mismatch the user returns to the start
          // without the retry counter being changed, unlike the first check.
          if (!UiModel.Registration.EmailAddressesMatchAndAreNotEmpty(out string failure_message))
          {
            UiModel.ShowEulaAgreements = true;
            AgreesToEula = false;
            Controller.Push(new BeginLicenseDiscovery(UiModel));
            return;
          }
          await HandleDiscoveryFailure(failure_reason);
          return;
        }
        UiModel.UserParameters = user_parameters;

        var license_discovery_status = await Task.Run(() =>
        {
          return LicenseDiscovery.CreateLicenseDiscovery(user_parameters, m_include_previous_license_key, out failure_reason);
        });
        // The status is stored even when it is null or unsuccessful, so later steps can see what
        // came back.
        UiModel.LicenseDiscoveryStatus = license_discovery_status;

        if (license_discovery_status == null || !license_discovery_status.Success)
        {
          // A status that came back but is marked unsuccessful goes straight to the error step,
          // with no diagnostics or retries. Only a null status takes the diagnostic path.
          if (license_discovery_status != null)
          {
            UiModel.ErrorMessage = failure_reason?.Message ?? string.Empty;
            ShowDiscoveryError(failure_reason);
          }
          else
          {
            await HandleDiscoveryFailure(failure_reason);
          }
          return;
        }

        // A successful call resets the counter, so any later failure gets the full retries again.
        UiModel.DiscoveryRetries = 0;

        if (license_discovery_status.Data == null)
        {
          UiModel.ErrorMessage = "License discovery success but license data is missing";
          Controller.Push(new DiscoveryError(UiModel));
          return;
        }

        // An unassigned license overrides the status code entirely.
        if (license_discovery_status.Data.UnassignedLicenseFound)
        {
          // UiModel.LicenseDiscoveryStatus contains info
          Controller.Push(new DiscoveryFoundLicenseLogin(UiModel));
          return;
        }

        switch (license_discovery_status.Data.Status)
        {
          case (int)LicenseDiscoveryStatusCodes.ErrorZooPermissionDenied: // Error: Zoo Permission Denied
            // Permission denied goes to the Zoo server step only when the status lists Zoo hosts;
            // otherwise it goes to the not-found step.
            if (UiModel.LicenseDiscoveryStatus?.Data?.ZooHosts != null)
            {
              Controller.Push(new DiscoveryFoundZooServer(UiModel));
              return;
            }
            Controller.Push(new DiscoveryNotFoundDialog(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.ConnectToServer:
            Controller.Push(new DiscoveryFoundLicenseLogin(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.UpgradeToFloating: //Upgrade to Floating
            Controller.Push(new DiscoveryLicenseReadyToMove(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.AssignLicense: //Assign
            if (IsLicenseExpired())
            {
              Controller.Push(new DiscoveryLicenseExpired(UiModel));
            }
            else
            {
              Controller.Push(new DiscoveryLicenseReadyToAssign(UiModel));
            }
            break;
          case (int)LicenseDiscoveryStatusCodes.InvalidOrNoLicenseFound: // No license found
            Controller.Push(new DiscoveryNotFoundDialog(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.RequestPreviousLicense: // Popup Request Previous License
          case (int)LicenseDiscoveryStatusCodes.RequestPreviousLicense2:
            Controller.Push(new DiscoveryPreviousLicenseKey(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.ChangeSerialWithEmail: // Change Email Address
          case (int)LicenseDiscoveryStatusCodes.EmailAddressMismatch:
            Controller.Push(new DiscoveryWrongEmailAddress(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.AlreadyAssignedOfferCloudZoo: // Already Assigned - Offer CloudZoo
            // With a device list present, the step is always ReadyToAssign. OfferCloudZooOnly is
            // set only when the first device's type is "CloudZoo", and an empty list leaves the
            // flag alone. A null list goes to LicenseInUse instead.
            if (UiModel.LicenseDiscoveryStatus?.Data?.DiscoveredOnDevices != null)
            {
              var deviceType = UiModel?.LicenseDiscoveryStatus?.Data?.DiscoveredOnDevices?.FirstOrDefault()?.DeviceType;
              if (deviceType == "CloudZoo")
              {
                UiModel.OfferCloudZooOnly = true;
              }
              Controller.Push(new DiscoveryLicenseReadyToAssign(UiModel));
              break;
            }
            Controller.Push(new DiscoveryLicenseInUse(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.AlreadyAssigned: // Already Assigned - to this user
            Controller.Push(new DiscoveryLicenseInUse(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.UpgradeLicenseFloatingOffer: // Upgrade to Floating offer
            Controller.Push(new DiscoveryLicenseReadyToMove(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.UpgradeLicenseFloatingOfferZoo: // Upgrade to Floating (Lan Zoo) offer
            Controller.Push(new DiscoveryLicenseReadyToMoveLanZoo(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.UpgradeLicenseFloatingOfferCloud: // Upgrade to Floating (Cloud Zoo) offer
            Controller.Push(new DiscoveryLicenseReadyToMoveCloudZoo(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.VerifyLicenseInfo:
            Controller.Push(new DiscoveryLicenseVerifyKey(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.RequestPreviousLicenseCodeOneTimeTry: // Expired License
            Controller.Push(new DiscoveryLicenseExpired(UiModel));
            break;
          case (int)LicenseDiscoveryStatusCodes.AuthenticationFailed: // Authentication Failed
            Controller.Push(new DiscoveryErrorStep(UiModel));
            break;
          default: // Not Found / General Error
            // For example, a Status of 99 gives "Unhandled Status Code: 99".
            UiModel.ErrorMessage = (license_discovery_status?.Data != null) ? string.Format("Unhandled Status Code: {0}", license_discovery_status.Data?.Status) : "Unknown status error";
            Controller.Push(new DiscoveryError(UiModel));
            break;
        }

      }
      catch (Exception exception)
      {
        if (null != UiModel)
        {
          // The exception is wrapped as a NetworkFailure so it is logged with its fault and
          // details and then takes the same diagnostic and retry path as a failed call.
          var failure = NetworkFailure.FromException(exception);
          UI.Util.Log("DiscoveryValidateLicense failed ({0})\n{1}", failure.Fault, failure.Details);
          await HandleDiscoveryFailure(failure);
        }
      }
    }

    public override Eto.Forms.Control GetMainContent()
    {
      var searchingImage = new Eto.Forms.ImageView
      {
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.LicenseDiscovery_searchingPng, new Eto.Drawing.Size(64, 64))
      };
      var textLabel = new Eto.Forms.Label
      {
        TextAlignment = Eto.Forms.TextAlignment.Left,
        Text = Rhino.UI.Localization.LocalizeString("Looking for your licenses...\n\nPlease wait...", 28)
      };
      var searchingLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
        Padding = new Eto.Drawing.Padding(60, 50, 0, 20)
      };
      searchingLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(searchingImage), new Eto.Forms.TableCell(textLabel)));

      var tableLayout = new Eto.Forms.TableLayout()
      {
        Spacing = new Eto.Drawing.Size(8, 8),
      };
      // The second argument (true) lets the searching layout take the full width.
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(searchingLayout, true)));
      // The empty scaling row pushes the progress bar to the bottom.
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(new Eto.Forms.Label())) { ScaleHeight = true });
      tableLayout.Rows.Add(new Eto.Forms.TableRow(new Eto.Forms.TableCell(new Eto.Forms.ProgressBar { Indeterminate = true })));
      return tableLayout;
    }

    /// <summary>
    /// Routes a failed attempt to a retry or to one of several error steps, after first storing the
    /// failure message (empty when there is none).
    /// </summary>
    private async Task HandleDiscoveryFailure(NetworkFailure failure)
    {
      UiModel.ErrorMessage = failure?.Message ?? string.Empty;
      // A ServerResponse fault shows the error directly without running diagnostics or retrying.
      if (failure != null && failure.Fault == NetworkFault.ServerResponse)
      {
        ShowDiscoveryError(failure);
        return;
      }

      NetworkDiagnosticsResult diagnostics;
      try
      {
        diagnostics = await NetworkDiagnostics.RunAsync();
      }
      catch (Exception exception)
      {
        // If the diagnostics themselves throw, the failure is logged and the server-not-found step
        // is shown, without any retry.
        UI.Util.Log("NetworkDiagnostics failed\n{0}", NetworkFailure.FromException(exception).Details);
        Controller.Push(new ServerNotFoundStep(UiModel));
        return;
      }

      UiModel.NetworkDiagnostics = diagnostics;
      // When the discovery endpoints are reachable, the failure is taken as one worth retrying, up
      // to MaxDiscoveryRetries times.
      if (diagnostics.DiscoveryEndpointsReachable)
      {
        if (UiModel.DiscoveryRetries < MaxDiscoveryRetries)
        {
          UiModel.DiscoveryRetries++;
          Controller.Push(new DiscoveryValidateLicense(UiModel, false));
          return;
        }

        UiModel.DiscoveryRetries = 0;
        ShowDiscoveryError(failure);
        return;
      }

      // ValidationServerDown is chosen only when the internet is reachable, neither the API nor
      // accounts is, and no proxy is detected. Every other combination, such as no internet or a
      // detected proxy, leads to ServerNotFoundStep.
      if (diagnostics.InternetReachable && !diagnostics.ApiReachable && !diagnostics.AccountsReachable && !diagnostics.ProxyDetected)
      {
        Controller.Push(new ValidationServerDown(UiModel));
      }
      else
      {
        Controller.Push(new ServerNotFoundStep(UiModel));
      }
    }

    private void ShowDiscoveryError(NetworkFailure failure)
    {
      // The details are set on DiscoveryError's static StackTrace before the step is pushed. A
      // null failure sets it to null.
      DiscoveryError.StackTrace = failure?.Details;
      Controller.Push(new DiscoveryError(UiModel));
    }

    private bool IsLicenseExpired()
    {
      // Verifies the product license through ZooClientParameters, passing whether the validation
      // grace period has expired by NTP time.
      var result = UiModel.ZooClientParameters.VerifyLicenseKey(UiModel.License.Data.ProductLicense, null, DateTime.MinValue, UiModel.License.IsLicenseValidationGracePeriodExpired(Time.NtpDateTimeNow()), out _);
      // DateAdded is set to the local current time before IsLicenseExpired is evaluated on the
      // same data.
      UiModel.License.Data.DateAdded = DateTime.Now;
      // The license counts as expired if verification returns anything but Success or if the
      // license data reports itself expired.
      return result != ValidateResult.Success || UiModel.License.Data.IsLicenseExpired();
    }
  }
}
