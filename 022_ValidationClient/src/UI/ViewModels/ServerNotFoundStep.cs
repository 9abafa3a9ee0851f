/*
 * Shows why the license server could not be reached by probing endpoints and turning each result
 * into text and advice. The constructor counts visits on the shared model and decides once whether
 * Back offers offline validation or only closes; Next always pushes ConnectToServer to retry.
 * GetMainContent builds the layout with a placeholder. OnShown then reuses a diagnostic result
 * left on the model or runs a new one, and ShowResults replaces the placeholder on the UI thread.
 * With no result at all, it lists three fixed addresses and warns that a browser reaching them
 * proves nothing.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using ValidationClient.UI.Models;
using ValidationClient.UI.Views;
using ValidationClient.Views;

namespace ValidationClient.UI.ViewModels
{
  /// <summary>
  /// Shown when a LicenseManager request could not be sent or timed out. It runs a direct
  /// network diagnostic so the user can see whether this computer can reach the RhinoAccounts
  /// API, the Entitlements API and the Cloud Zoo - rather than being offered a destructive
  /// decision without even knowing whether Rhino touched the network at all.
  /// </summary>
  class ServerNotFoundStep : BaseValidationStep
  {
    /// <summary>The offline offer is withheld until this step has been shown this many times.</summary>
    const int VisitsBeforeOfflineOffer = 2;

    /// <summary>
    /// Fixed at construction: Back offers offline validation only when this is true.
    /// </summary>
    readonly bool m_offer_offline;
    /// <summary>
    /// Both are kept as fields so ShowResults can fill them, inside the layout GetMainContent
    /// returned, after the async diagnostic finishes.
    /// </summary>
    readonly Panel m_results_panel = new Panel();
    readonly Label m_footer = new Label { Wrap = WrapMode.Word, TextAlignment = TextAlignment.Left };

    public ServerNotFoundStep(LicenseUiModel uiModel)
      : base(uiModel)
    {
      // The count lives on the model, so it grows with each new instance. If it starts at zero, it
      // reaches VisitsBeforeOfflineOffer on the second construction, and from then on Back offers
      // offline validation.
      uiModel.CannotConnectShownCount++;
      m_offer_offline = uiModel.CannotConnectShownCount >= VisitsBeforeOfflineOffer;

      Title                 = Localization.LocalizeString("Rhino cannot connect", 599);
      BackButtonText        = m_offer_offline
                              ? Localization.LocalizeString("Proceed with an offline validation", 31)
                              : Localization.LocalizeString("Close", 48);
      NextButtonText        = Localization.LocalizeString("Try again", 32);
    }

    public override Control GetMainContent()
    {
      var heading = new Label
      {
        Font              = Fonts.HeadingFont.ToEto(),
        Text              = Localization.LocalizeString("Rhino is unable to connect to our servers:", 600),
        Wrap              = WrapMode.Word,
        VerticalAlignment = VerticalAlignment.Top,
        TextAlignment     = TextAlignment.Left
      };

      // Each build resets the panel to the testing message and clears the footer until OnShown
      // fills them.
      m_results_panel.Content = new Label
      {
        Text          = Localization.LocalizeString("Testing your connection...", 615),
        TextAlignment = TextAlignment.Left
      };

      m_footer.Text = string.Empty;

      var layout = new TableLayout
      {
        Spacing = new Size(8, 10),
        Padding = new Padding(0, 60, 0, 0)
      };
      layout.Rows.Add(new TableRow(new TableCell(heading, false)));
      layout.Rows.Add(new TableRow(new TableCell(m_results_panel, false)));
      layout.Rows.Add(new TableRow(new TableCell(m_footer, false)));
      layout.Rows.Add(new TableRow(new TableCell(new Label(), false)) { ScaleHeight = true });
      return layout;
    }

    public override async void OnShown()
    {
      base.OnShown();

      // The failure that brought us here may itself be the diagnostic's result.
      NetworkDiagnosticsResult diagnostics = UiModel.NetworkDiagnostics;
      // Clearing it means a later showing runs a fresh diagnostic instead of reusing old results.
      UiModel.NetworkDiagnostics = null;

      if (null == diagnostics)
      {
        try
        {
          diagnostics = await NetworkDiagnostics.RunAsync();
        }
        catch (Exception ex)
        {
          // A throw is logged and treated like a missing result, which falls back to the fixed
          // address list.
          Util.Log("NetworkDiagnostics failed\n{0}", NetworkFailure.FromException(ex).Details);
          diagnostics = null;
        }
      }

      // Controls are changed through Invoke so the update runs on the UI thread, whatever thread
      // the await resumed on.
      Application.Instance.Invoke(() => ShowResults(diagnostics));
    }

    /// <summary>
    /// Render the diagnostic. Submits nothing and touches no license state, so it is safe to
    /// run as often as the user clicks "Try again".
    /// </summary>
    void ShowResults(NetworkDiagnosticsResult diagnostics)
    {
      if (null == diagnostics)
      {
        var layout = new TableLayout { Spacing = new Size(0, 6) };
        layout.Rows.Add(new TableRow(new TableCell(CreateLink("https://api.vendor.example"), true)));
        layout.Rows.Add(new TableRow(new TableCell(CreateLink("https://accounts.vendor.example"), true)));
        layout.Rows.Add(new TableRow(new TableCell(CreateLink("https://cloudzoo.vendor.example"), true)));
        m_results_panel.Content = layout;
        m_footer.Text = Localization.LocalizeString("Rhino needs to reach the addresses above. Opening them in a web browser does not prove that Rhino can: a firewall or antivirus can allow your browser and block Rhino.", 616);
        return;
      }

      var table = new TableLayout { Spacing = new Size(0, 2) };

      // Each probe adds a link row and an outcome row, with a spacer between probes but not after
      // the last; three probes give six rows plus two spacers, eight in all.
      for (int i = 0; i < diagnostics.Probes.Count; i++)
      {
        EndpointProbe probe = diagnostics.Probes[i];

        var outcome = new Label
        {
          Text          = probe.Reachable ? Localization.LocalizeString("reachable", 617) : DescribeFailure(probe),
          Wrap          = WrapMode.Word,
          TextAlignment = TextAlignment.Right
        };

        table.Rows.Add(new TableRow(new TableCell(CreateLink(probe.Label), true)));
        table.Rows.Add(new TableRow(new TableCell(outcome, true)));

        if (i < diagnostics.Probes.Count - 1)
          table.Rows.Add(new TableRow(new TableCell(new Panel { Height = 8 }, false)));
      }

      // The proxy note adds its own spacer and a full-width message after the probe rows.
      if (diagnostics.ProxyDetected)
      {
        table.Rows.Add(new TableRow(new TableCell(new Panel { Height = 8 }, false)));
        table.Rows.Add(new TableRow(new TableCell(new Label
        {
          Text          = Localization.LocalizeString("A proxy server is configured for these addresses.", 618),
          Wrap          = WrapMode.Word,
          TextAlignment = TextAlignment.Left
        }, true)));
      }

      m_results_panel.Content = table;
      m_footer.Text = Advice(diagnostics);
    }

    static string DescribeFailure(EndpointProbe probe)
    {
      // A non-empty detail is appended to blocked; otherwise blocked stands alone.
      if (!string.IsNullOrEmpty(probe.Detail))
        return string.Format(Localization.LocalizeString("blocked - {0}", 620), probe.Detail);

      return Localization.LocalizeString("blocked", 619);
    }

    static string Advice(NetworkDiagnosticsResult diagnostics)
    {
      // The checks run in order, so full reachability wins even with a proxy set, and being
      // offline is reported before any proxy advice.
      if (diagnostics.AllReachable)
        return Localization.LocalizeString("Everything Rhino needs is reachable now. Click Try again.", 621);

      if (!diagnostics.InternetReachable)
        return Localization.LocalizeString("This computer does not appear to be online. Reconnect to your network, then click Try again.", 622);

      if (diagnostics.ProxyDetected)
        return Localization.LocalizeString("Your computer is online, but Rhino cannot get through your proxy server to the addresses above. Ask whoever manages your network to allow Rhino to reach them, then click Try again.", 623);

      // Reached when the computer is online, not every endpoint is reachable and no proxy was
      // detected.
      return Localization.LocalizeString("Your computer is online, but something on it is blocking Rhino from the addresses above - usually a firewall, VPN or antivirus. Opening those addresses in a web browser does not rule this out: they can allow your browser and block Rhino. Allow Rhino itself to reach them, then click Try again.", 624);
    }

    /// <summary>A link that opens the given address.</summary>
    static Control CreateLink(string url)
    {
      var label = new WrappingLinkLabel
      {
        Text          = url,
        Wrap          = WrapMode.None,
        TextAlignment = TextAlignment.Left
      };
      // With UseShellExecute set, the address is handed to the system, which opens it in the
      // default handler.
      label.Click += (sender, args) =>
        System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(url) { UseShellExecute = true });
      return label;
    }

    public override bool OnBackButtonClicked()
    {
      if (!m_offer_offline)
      {
        // There is no sensible answer from here - the user just needs Rhino running.
        Controller.Close();
        return false;
      }

      // The offline path sets ValidateOffline, clears the retry flag and asks for a key; both
      // branches navigate on their own and return false.
      UiModel.ValidateOffline = true;
      UiModel.TryNetworkConnectionAgain = false;
      Controller.Push(new EnterLicenseKey(UiModel));
      return false;
    }

    public override bool OnNextButtonClicked()
    {
      // Retry clears ValidateOffline and sets TryNetworkConnectionAgain, the reverse of the
      // offline path, before pushing ConnectToServer.
      UiModel.ValidateOffline = false;
      UiModel.TryNetworkConnectionAgain = true;
      Controller.Push(new ConnectToServer(UiModel));
      return false;
    }
  }
}
