/*
 * Static entry points for the license UI: yes/no login prompts, the validation wizard, the
 * Rhino-expired dialog and plain message boxes. Each Show...Form method picks a first
 * BaseValidationStep and passes it to ShowValidationWizard. The choice depends on the model's
 * Result and capabilities, saved settings, and whether Rhino allows internet access.
 * ShowValidationWizard stores the step as the model's InitialStep, resets Result to Undefined and
 * shows ValidationWizardForm modally. The returned bool is true only if something inside the
 * wizard set Result to a value other than Undefined. Most paths call KillSplash first so the
 * splash screen cannot sit on top of the dialog.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Runtime;
using Rhino.UI;

using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;
using ZooCommon;

namespace ValidationClient.UI
{
  public static class Dialogs
  {
    public static bool ShowLoginDialogBox()
    {
      // Invoke runs the prompt on the UI thread and blocks the caller until the user answers, so
      // this can be called from a worker thread.
      return Eto.Forms.Application.Instance.Invoke(() =>
      {
        Rhino.UI.Dialogs.KillSplash();

        string prompt = Localization.LocalizeString("You are not currently logged in to your Rhino Account. Would you like to log in now?", 455);
        string caption = Localization.LocalizeString("Login Required", 106);

        return MessageBox.Show(prompt, caption, MessageBoxButtons.YesNo,
                               MessageBoxType.Question, MessageBoxDefaultButton.Yes) == DialogResult.Yes;
      });
    }

    /// <summary>
    /// The token is only checked before the task starts running, so cancelling after the message
    /// box is up does not close it.
    /// </summary>
    public static System.Threading.Tasks.Task<bool> ShowLoginDialogBoxTask(System.Threading.CancellationToken cancelToken)
    {
      return System.Threading.Tasks.Task.Run(() => ShowLoginDialogBox(),
                                             cancelToken);
    }

    private static void ShowDialog(Dialog dialog, Control parentControl)
    {
      Rhino.UI.Dialogs.KillSplash();
      dialog.ShowModal(parentControl);
    }

    /// <summary>
    /// Puts a dialog in the middle of the primary screen; a 400x300 dialog on a 1920x1080 screen
    /// goes to (760, 390). A sender that is not a Dialog is ignored.
    /// </summary>
    private static void CenterDialogOnScreen(object sender, EventArgs e)
    {
      Dialog d = sender as Dialog;
      if (d == null) return;

      RectangleF screen = Screen.PrimaryScreen.Bounds;
      var middleHorizontal = screen.Width / 2d - d.Width / 2d;
      var middleVertical = screen.Height / 2d - d.Height / 2d;
      d.Location = new Point((int)middleHorizontal, (int)middleVertical);
    }

    /// <summary>
    /// A manual or already-succeeded validation starts at SetZooServer. Products with floating
    /// license assignment go through one of the discovery steps. Every other case starts at
    /// SelectLicense.
    /// </summary>
    public static bool ShowClientLicenseForm(LicenseUiModel uiModel)
    {
      BaseValidationStep firstStep;
      var res = uiModel.Result;
      if (res == LicenseUiModelResult.ValidateManually || res == LicenseUiModelResult.ValidateSucceeded)
      {
        // the Rhino command is invoking us to verify the license
        firstStep = new SetZooServer(uiModel);
      }
      else if ((uiModel.ZooClientParameters.Capabilities & Rhino.PlugIns.LicenseCapabilities.FloatingLicenseAssignment) == Rhino.PlugIns.LicenseCapabilities.FloatingLicenseAssignment)
      {
        // Show the float license discovery wizard
        if (uiModel.LicenseDiscoveryStatus != null && (uiModel.LicenseDiscoveryStatus.Data?.UnassignedLicenseFound ?? false))
        {
          // Prefers an unassigned license whose values contain "eLIS" and falls back to one
          // containing "Evaluation". If neither matches, details is null and the user is sent to
          // DiscoveryEnterLicenseKey.
          var details = uiModel.LicenseDiscoveryStatus.Data.UnassignedLicenseDetails.Any(c => c.ContainsValue("eLIS")) ?
            uiModel.LicenseDiscoveryStatus.Data.UnassignedLicenseDetails.FirstOrDefault(c => c.ContainsValue("eLIS")) :
            uiModel.LicenseDiscoveryStatus.Data.UnassignedLicenseDetails.FirstOrDefault(c => c.ContainsValue("Evaluation"));

          if (details != null && details.ContainsKey("key"))
          {
            // The discovered key is copied into both the user parameters and the license data.
            // Owner, organization, product GUID and host name are filled too, so
            // DiscoveryLicenseReadyToAssign has everything it needs without asking the user.
            details.TryGetValue("key", out var keyValue);
            uiModel.UserParameters.LicenseKey = keyValue;
            uiModel.License.Data.ProductLicense = keyValue;
            uiModel.License.Header.PluginId = uiModel.ZooClientParameters.ProductGuid;
            uiModel.License.Data.RegisteredOwner = uiModel.Registration.Name;
            uiModel.License.Data.RegisteredOrganization = uiModel.Registration.Organization;
            uiModel.License.Owner = ZooClientSettings.LocalHostName();

            firstStep = new ValidationClient.ViewModels.DiscoveryLicenseReadyToAssign(uiModel);

          }
          else
          {
            firstStep = new ValidationClient.ViewModels.DiscoveryEnterLicenseKey(uiModel);
          }

        }
        else if (!string.IsNullOrEmpty(uiModel.ExistingLicense.Product) || uiModel.ChangeLicenseFloatLicense)
        {
          // A requested float-license change wins over an existing product and goes straight to
          // the network activity step.
          if (uiModel.ChangeLicenseFloatLicense)
            firstStep = new RhinoAccountsNetworkActivityStep(uiModel) { };
          else
            firstStep = new ValidationClient.ViewModels.DiscoveryChangeLicense(uiModel);
        }
        else if (uiModel.StartDiscoveryAtNetworkStep)
        {
          // start with discovery bypassing Plugin Eula agreement wizard step.
          uiModel.ShowEulaAgreements = false;
          // The EULA and entry steps are skipped, so the registration email is taken from the
          // license data instead.
          uiModel.Registration.EmailAddress = uiModel.License.Data.RegisteredEmail;
          firstStep = new ValidationClient.ViewModels.DiscoveryValidateLicense(uiModel, false);
        }
        else
        {
          firstStep = new ValidationClient.ViewModels.BeginLicenseDiscovery(uiModel);
        }

      }
      else
      {
        // show the original login dialog wizard
        firstStep = new SelectLicense(uiModel);
      }

      return ShowValidationWizard(firstStep, uiModel.ParentWindow);
    }


    public static bool ShowValidationFormConfirmEmail(LicenseUiModel uiModel)
    {
      return ShowValidationFormConfirmEmail(uiModel, null);
    }

    /// <summary>
    /// If an authenticated email is given, all three email fields are filled and EnterEmail is
    /// skipped. Otherwise EnterEmail runs first. Either way the next step is ConnectToServer when
    /// internet access is allowed, else ValidateManually.
    /// </summary>
    public static bool ShowValidationFormConfirmEmail(LicenseUiModel uiModel, string authenticatedEmail)
    {
      if (!String.IsNullOrWhiteSpace(authenticatedEmail))
      {
        // pre-fill saved email
        uiModel.Registration.EmailAddress = authenticatedEmail;
        uiModel.Registration.ConfirmEmailAddress = authenticatedEmail;
        uiModel.License.Data.RegisteredEmail = authenticatedEmail;
        BaseValidationStep nextStep;
        if (!RhinoApp.IsInternetAccessAllowed)
        {
          nextStep = new ValidateManually(uiModel);
        }
        else
        {
          nextStep = new ConnectToServer(uiModel);
        }
        // display wizard
        return Dialogs.ShowValidationWizard(nextStep, uiModel.ParentWindow);
      }

      // ask the user to enter email
      var firstStep = new EnterEmail(uiModel);
      if (RhinoApp.IsInternetAccessAllowed)
      {
        firstStep.NextStep = new ConnectToServer(uiModel);
      }
      else
      {
        firstStep.NextStep = new ValidateManually(uiModel);
      }

      return Dialogs.ShowValidationWizard(firstStep, uiModel.ParentWindow);
    }

    public static bool ShowLicenseValidationForm(LicenseUiModel uiModel)
    {
      BaseValidationStep firstStep;
      // Any non-blank ManualValidationInProgress setting sends the wizard straight to entering the
      // validation code, whatever the rest of the model holds.
      if (!String.IsNullOrWhiteSpace(Settings.GetSetting("ManualValidationInProgress")))
      {
        return ShowValidationWizard(new EnterValidationCode(uiModel), uiModel.ParentWindow);
      }

      if (String.IsNullOrEmpty(uiModel.License.Data.RegisteredEmail))
      {
        // email has not been saved, need to ask user
        BaseValidationStep nextStep = null;
        if (RhinoApp.IsInternetAccessAllowed)
          nextStep = new ConnectToServer(uiModel);
        else
          nextStep = new ValidateManually(uiModel);

        // A standalone license starts at Welcome; any other license starts at EnterEmail, which
        // continues to nextStep.
        if (uiModel.License.IsStandalone())
        {
          firstStep = new Welcome(uiModel);
        }
        else
        {
          firstStep = new EnterEmail(uiModel, nextStep);
        }

      }
      else
      {
        // skip entering email
        if (RhinoApp.IsInternetAccessAllowed)
        {
          firstStep = new ConnectToServer(uiModel);
        }
        else
        {
          firstStep = new ValidateManually(uiModel);
        }
      }
      return ShowValidationWizard(firstStep, uiModel.ParentWindow);
    }

    public static bool ShowExpiringLicenseForm(LicenseUiModel uiModel, Control parentControl)
    {
      BaseValidationStep step = new LicenseExpiring(uiModel);
      return ShowValidationWizard(step, parentControl);
    }

    public static bool ShowLicenseActivationForm(LicenseUiModel uiModel)
    {
      // With internet access off, the reason is logged and false is returned without showing any
      // UI.
      if (!RhinoApp.IsInternetAccessAllowed)
      {
        Util.Log("rhinoN://license validation stopped: internet access is disabled in Rhino's options");
        return false;
      }
      // skip registration
      uiModel.SkipRegistration = true;
      // Registration is skipped; the wizard runs ConnectToServer followed by ValidateWithServer.
      var cts = new ConnectToServer(uiModel, new ValidateWithServer(uiModel));
      return ShowValidationWizard(cts, uiModel.ParentWindow);
    }

    // Displays the wizard form starting at the given step.
    private static bool ShowValidationWizard(BaseValidationStep firstStep, Control parentControl)
    {
      LicenseUiModel uiModel = firstStep.UiModel;
      uiModel.InitialStep = firstStep;

      ValidationWizardForm wizard = new ValidationWizardForm(uiModel);
      // Result is reset after the form is built and just before it is shown. This way neither a
      // value left over from an earlier wizard nor one set during construction can count as
      // success.
      uiModel.Result = LicenseUiModelResult.Undefined;
      ShowDialog(wizard, parentControl);
      return uiModel.Result != LicenseUiModelResult.Undefined;
    }

    public static void ShowBuyLicenseUi(Guid productId)
    {
      // Appends the GUID in its default hyphenated form to the configured license URL and opens it
      // through the shell.
      System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(string.Format("{0}{1}", ZooClientSettings.LicenseUrl(), productId.ToString())) { UseShellExecute = true });
    }

    /// <summary>
    /// Returns true only when the dialog closed with OK. result is set to 1234 only when
    /// KeepRhinoOpen is true; otherwise the caller's value is left as it was.
    /// </summary>
    public static bool ShowRhinoExpiredMessage(Rhino.Runtime.Mode mode, Control parentWindow, ref int result)
    {
      RhinoExpiredMessage message = new RhinoExpiredMessage(mode);
      ShowDialog(message, parentWindow);
      if (message.KeepRhinoOpen)
      {
        result = 1234;
      }
      return message.Result == DialogResult.Ok;
    }

    #region MessageBox
    public static void MessageBoxInformation(object owner, string message)
    {
      Rhino.UI.Dialogs.KillSplash();
      Eto.Forms.MessageBox.Show(message, AppTitle(), MessageBoxButtons.OK, MessageBoxType.Information);
    }
    public static void MessageBoxWarning(string message)
    {
      MessageBoxWarning(null, message);
    }
    public static void MessageBoxWarning(object owner, string message)
    {
      Rhino.UI.Dialogs.KillSplash();
      Eto.Forms.MessageBox.Show(message, AppTitle(), MessageBoxButtons.OK, MessageBoxType.Warning);
    }

    public static void MessageBoxError(object owner, string message)
    {
      Rhino.UI.Dialogs.KillSplash();
      Eto.Forms.MessageBox.Show(message, AppTitle(), MessageBoxButtons.OK, MessageBoxType.Error);
    }

    /// <summary>
    /// Goes through Rhino's own message dialog instead of Eto and returns Rhino's result type.
    /// </summary>
    public static ShowMessageResult ShowMessage(string message, string title, ShowMessageButton buttons, ShowMessageIcon icon)
    {
      return Rhino.UI.Dialogs.ShowMessage(message, title, buttons, icon);
    }

    public static string AppTitle()
    {
      return Localization.LocalizeString("License Manager", 492);
    }
    #endregion
  }
}
