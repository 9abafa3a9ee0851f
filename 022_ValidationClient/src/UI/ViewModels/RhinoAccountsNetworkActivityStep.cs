/*
 * Runs a browser-based sign-in that adds the license to the user's account, showing progress text
 * while it waits. Each showing cancels any run still pending and starts a new one with a fresh
 * CancellationTokenSource, which the Back button also cancels. The service calls
 * AddLicenseRedirectFunc to get the page to open, and every label change goes through
 * Application.Instance so the background work never touches controls directly. Success records the
 * CloudZoo result and closes the dialog; other failures show a message whose Cancel button leaves
 * the step.
 */
using Eto.Drawing;
using Eto.Forms;
using TelteRa.RhinoAccounts;
using Rhino.ApplicationSettings;
using Rhino.Resources;
using Rhino.UI;
using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using ValidationClient.UI.Models;

namespace ValidationClient.UI.ViewModels
{
  class RhinoAccountsNetworkActivityStep : BaseValidationStep
  {
    ProgressBar progressBar = new ProgressBar { Indeterminate = true };
    Label progressLabel = new Label();
    Label descriptionLabel = new Label();
    /// <summary>
    /// Shared between OnShown, which replaces it, and OnBackButtonClicked, which cancels it.
    /// </summary>
    CancellationTokenSource cancellationTokenSource;
    LinkButton browserDidntOpenButton = new LinkButton();
    /// <summary>
    /// A transparent read-only text area lets the address be selected and copied; it stays hidden
    /// until the user asks for it.
    /// </summary>
    TextArea URLLabel = new TextArea { BackgroundColor = new Color(0f, 0f, 0f, 0f), Visible = false, ReadOnly = true };

    public RhinoAccountsNetworkActivityStep(LicenseUiModel uiModel) : base(uiModel)
    {
      Title = Localization.LocalizeString("Rhino Account", 480); // "Rhino Account";

      progressLabel.TextAlignment = TextAlignment.Center;
      // Keeps the family and decoration of the default label font, 4 points larger and bold.
      progressLabel.Font = new Font(progressLabel.Font.Family.ToString(), progressLabel.Font.Size + 4, FontStyle.Bold, progressLabel.Font.FontDecoration);
      descriptionLabel.TextAlignment = MessageTextAlignment;
      browserDidntOpenButton.Text = Localization.LocalizeString("My Browser Didn't Open...", 481); // "My Browser Didn't Open...";
      browserDidntOpenButton.Click += BrowserDidntOpen_Click;

      BackButtonText = DefaultBackButtonText;
    }

    private void BrowserDidntOpen_Click(object sender, EventArgs e)
    {
      browserDidntOpenButton.Visible = false;
      URLLabel.Visible = true;
      descriptionLabel.Text = Localization.LocalizeString("Copy and paste the link below in your browser:", 483); // "Copy and paste the link below in your browser:";
    }

    /// <summary>
    /// Gets the address the browser is sent to, given the redirect address from the service. The
    /// work is synchronous, and the result is wrapped with Task.FromResult.
    /// </summary>
    Task<Uri> AddLicenseRedirectFunc(Uri uri, Tuple<TelteRa.RhinoAccounts.OpenIDConnectToken, TelteRa.RhinoAccounts.OAuth2Token> tokens, CancellationToken cancellationToken)
    {
      // Invoke runs the update on the UI thread and waits for it before the query is built.
      Application.Instance.Invoke(() =>
      {
        progressLabel.Text = Localization.LocalizeString("Waiting for you to add license...", 484); // "Waiting for you to add license...";
        descriptionLabel.Text = Localization.LocalizeString("Your web browser opened to help you add a license.", 485); //"Your web browser opened to help you add a license.";
      });

      // Parsing an empty string yields a collection whose ToString writes the pairs URL-encoded.
      var query = HttpUtility.ParseQueryString(string.Empty);
      query.Add("controller", "add_licenses");

      // The key entered now wins and a valid existing license is the fallback; with neither, no
      // licenseKeys[] entry is sent.
      if (!string.IsNullOrEmpty(UiModel.License.Data.ProductLicense))
        query.Add("licenseKeys[]", UiModel.License.Data.ProductLicense);
      else if (UiModel.ExistingLicense.IsValid())
        query.Add("licenseKeys[]", UiModel.ExistingLicense.Data.ProductLicense);

      query.Add("productIds[]", UiModel.ZooClientParameters.LicenseGuid.ToString());
      query.Add("redirectURL", uri.ToString());
      query.Add("previousLicenseKeys[]", UiModel.Registration.UpgradeCDKey);
      query.Add("email", UiModel.Registration.EmailAddress);

      return Task.FromResult(new Uri($"https://www.vendor.example/licenses?{query.ToString()}"));
    }

    async Task LoginAndAddLicenseAsync(CancellationToken cancelToken)
    {
      try
      {
        var entitlementManager = new EntitlementsManagerService { AppInfo = Util.AppInfo };
        // Application.Instance.Invoke is passed as the callback for when the browser fails to
        // open.
        var addLicense = await entitlementManager.LoginAndAddAccountLicense(AddLicenseRedirectFunc, onBrowserDidntOpenAsync: Application.Instance.Invoke, cancellationToken: cancelToken);
        await Application.Instance.InvokeAsync(() =>
        {
          progressLabel.Text = Localization.LocalizeString("Waiting for you to login...", 482); //"Waiting for you to login...";
          URLLabel.Visible = false;
          browserDidntOpenButton.Visible = true;
        });

        Tuple<string, string> x = await addLicense.getClientUserInformationAsync(cancelToken);

        await Application.Instance.InvokeAsync(() =>
        {
          descriptionLabel.Text = x.Item1;
          if (x.Item2 != null)
          {
            URLLabel.Text = x.Item2;
          }
        });

        UiModel.Result = LicenseUiModelResult.CloudZoo;
        Controller.Close();
      }
      catch (Exception e)
      {
        // Cancellation from Back or from a new showing ends quietly, with no message.
        if (cancelToken.IsCancellationRequested)
          return;

        Application.Instance.Invoke(() =>
        {
          // OK leaves this step in place without retrying; Cancel pops it.
          if (Dialogs.ShowMessage(e.Message, "", ShowMessageButton.OKCancel, ShowMessageIcon.Error) == ShowMessageResult.Cancel)
            Controller.Pop();
        });
      }
    }

    public override void OnShown()
    {
      if (null != cancellationTokenSource)
      {
        if (!cancellationTokenSource.IsCancellationRequested)
          cancellationTokenSource.Cancel();
      }
      cancellationTokenSource = new CancellationTokenSource();
      _ = LoginAndAddLicenseAsync(cancellationTokenSource.Token);
    }

    public override bool OnBackButtonClicked()
    {
      cancellationTokenSource.Cancel();
      return true;
    }

    public override Control GetMainContent()
    {
      // The two empty strings become blank rows above the progress text.
      return new TableLayout
      {
        Spacing = new Size(10, 10),
        Rows =
        {
          "",
          "",
          progressLabel,
          progressBar,
          descriptionLabel,
          new TableLayout
          {
            Rows =
            {
              new TableRow
              {
                Cells =
                {
                  null,
                  browserDidntOpenButton,
                  null
                }
              }
            }
          },
          URLLabel
        },
      };
    }
  }
}
