/*
 * Builds the wizard page shown when license discovery reports LAN Zoo servers, lets the user pick
 * one from a drop-down, and checks that choice before the wizard closes. GetMainContent reads the
 * registered email and the discovered host list from the shared LicenseUiModel. The drop-down
 * handlers write the chosen host key and the Manual detection method back into that model.
 * OnNextButtonClicked then runs ValidateZooServerInfo. That method resolves the host and pings it
 * through the model's CanPingZooServer delegate, and only after a successful ping does it save or
 * clear the Zoo server setting and close the controller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using ValidationClient.Controllers;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.Views;
using ZooCommon;
using WrapMode = Eto.Forms.WrapMode;

namespace ValidationClient.ViewModels;

internal class DiscoveryFoundZooServer : BaseValidationStep
{
    /// <summary>
    /// Chains to the one-argument constructor first, so the page settings are in place before
    /// NextStep is stored.
    /// </summary>
    public DiscoveryFoundZooServer(LicenseUiModel uiModel, BaseValidationStep nextStep) : this(uiModel) => NextStep = nextStep;

    public DiscoveryFoundZooServer(LicenseUiModel uiModel) : base(uiModel)
    {
      AgreesToEula = true;
      ShowDiscoveryModeOptions = true;
      Title = Localization.LocalizeString("LAN Zoo Server Found!", 540);
      NextButtonText = DefaultNextButtonText;
      BackButtonText = DefaultBackButtonText;
    }

    public BaseValidationStep NextStep { get; set; }

    public override Eto.Forms.Control GetMainContent()
    {
      // The result is set as soon as the page is built, so the model carries manual Zoo detection
      // before Next is ever pressed.
      UiModel.Result = LicenseUiModelResult.ZooManualDetect;
      string text = UiModel?.License?.Data?.RegisteredEmail;
      string s = string.Empty;
      if (!string.IsNullOrEmpty(text))
      {
        // MailAddress parses the whole address and Host keeps only the part after the @, which
        // fills the domain in the message; with no email the domain stays empty.
        s = new System.Net.Mail.MailAddress(text).Host;
      }
      ImageView imageView = new ImageView
      {
        Image = Icons.TryGet(ResourceIds.LicenseDiscovery_zooPng, new Size(64, 64))
      };
      string message = string.Format(Localization.LocalizeString("A LAN Zoo server is running in the {0} domain.", 541), s);
      Label label = new Label
      {
        Text = message, Wrap = WrapMode.Word
      };
      TableLayout tableLayout1 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(0, 50, 0, 20)
      };
      tableLayout1.Rows.Add(new TableRow(new TableCell[4]
      {
        new TableCell(new Label(), false),
        new TableCell(imageView, false),
        new TableCell(label, true),
        new TableCell(new Label(), false)
      }));
      Label label2 = new Label
      {
        Text = Localization.LocalizeString("Connect to Zoo server:", 542)
      };
      // Hosts are sorted by key. A null anywhere in the chain yields an empty list instead of
      // null, so the loop and the Count check below still work.
      List<KeyValuePair<string, string>> host_names = UiModel?.LicenseDiscoveryStatus?.Data?.ZooHosts?.OrderBy(c => c.Key)?.ToList() ?? new List<KeyValuePair<string, string>>();
      DropDown dd_zoo_hosts = new DropDown();
      foreach (KeyValuePair<string, string> keyValuePair in host_names)
      {
        // Each entry shows as "Value (Key)": a value A with key B is listed as "A (B)". Only the
        // key is ever written to the model.
        dd_zoo_hosts.Items.Add(keyValuePair.Value + " (" + keyValuePair.Key + ")");
      }
      dd_zoo_hosts.SelectedIndex = 0;
      // Focusing the list switches the model to Manual, so validation reads ZooServerName instead
      // of auto-detecting.
      dd_zoo_hosts.GotFocus += (sender, args) => UiModel.ZooDetectionMethod = ZooDetectionMethod.Manual;
      // The list index matches host_names because both were filled in the same order.
      dd_zoo_hosts.SelectedIndexChanged += (sender, args) => UiModel.ZooServerName = host_names[dd_zoo_hosts.SelectedIndex].Key;
      // The first host was selected before the handler was attached, so its key is stored here.
      if (host_names.Count > 0)
        UiModel.ZooServerName = host_names[0].Key;
      WrappingLinkLabel wrappingLinkLabel = new WrappingLinkLabel
      {
        Text = Localization.LocalizeString("Email my administrator", 543),
        TextAlignment = TextAlignment.Right
      };
      TableLayout tableLayout2 = new TableLayout
      {
        Spacing = new Size(8, 8), 
        Padding = new Padding(20)
      };
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(label2, false)
      }));
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(dd_zoo_hosts, false)
      }));
      tableLayout2.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(wrappingLinkLabel, false)
      }));
      TableLayout tableLayout3 = new TableLayout
      {
        Spacing = new Size(8, 8)
      };
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout1, false)
      }));
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(tableLayout2, false)
      }));
      tableLayout3.Rows.Add(new TableRow(new TableCell[1]
      {
        new TableCell(new Label(), false)
      })
      {
        ScaleHeight = true
      });
      return tableLayout3;
    }

    public override bool OnNextButtonClicked()
    {
      if (!ValidateZooServerInfo())
        return false;
      UiModel.Result = LicenseUiModelResult.ZooManualDetect;
      Controller.Close();
      return true;
    }

    /// <summary>
    /// Returns true only when a host name was resolved and the ping delegate reached it. Every
    /// false return first shows a warning.
    /// </summary>
    public bool ValidateZooServerInfo()
    {
      string zooServerHostName;
      // Auto-detection takes the default host from client settings. If there is none, the model is
      // switched to Manual, so the next attempt uses the selected name.
      if (UiModel.ZooDetectionMethod == ZooDetectionMethod.Autodetect)
      {
        zooServerHostName = ZooClientSettings.DefaultHostName();
        if (string.IsNullOrEmpty(zooServerHostName))
        {
          string message = Localization.LocalizeString("Unable to detect Zoo server automatically.", 180);
          UI.Dialogs.MessageBoxWarning(UiModel.Controller, message);
          UiModel.ZooDetectionMethod = ZooDetectionMethod.Manual;
          return false;
        }
      }
      else
      {
        // Whitespace-only input trims to empty and gets the same prompt as no input.
        string str = UiModel.ZooServerName?.Trim();
        if (string.IsNullOrEmpty(str))
        {
          UI.Dialogs.MessageBoxWarning(UiModel.Controller, Localization.LocalizeString("Please enter the host name or IP address of your Zoo server.", 430));
          return false;
        }
        // The trimmed name is resolved here, but the untrimmed ZooServerName is what gets saved
        // after a successful ping.
        zooServerHostName = ZooClientSettings.LookupHostName(str);
        if (string.IsNullOrEmpty(zooServerHostName))
        {
          string message = string.Format(Localization.LocalizeString("Unable to find the Zoo server \"{0}\".", 181), str);
          UI.Dialogs.MessageBoxWarning(UiModel.Controller, message);
          return false;
        }
      }
      // This text is shown only when the model has no CanPingZooServer delegate; a failed ping
      // replaces it below.
      string message1 = Localization.LocalizeString("CanPingZooServer delegate not implemented.", 150);
      if (UiModel.CanPingZooServer != null)
      {
        if (UiModel.CanPingZooServer(zooServerHostName))
        {
          // Settings change only after a successful ping. A manual choice is stored as the server
          // name and key, while auto-detection clears both.
          if (UiModel.ZooDetectionMethod == ZooDetectionMethod.Manual)
          {
            ZooClientSettings.SetZooServerName(UiModel.ZooServerName);
            ZooClientSettings.WriteZooServerKey(UiModel.ZooServerName);
          }
          else
          {
            ZooClientSettings.SetZooServerName("");
            ZooClientSettings.RemoveZooServerKey();
          }
          return true;
        }
        // The failure text names the server only in manual mode, where a name was chosen.
        message1 = UiModel.ZooDetectionMethod != ZooDetectionMethod.Autodetect ? string.Format(Localization.LocalizeString("Connectivity test with the Zoo server \"{0}\" failed.", 185), UiModel.ZooServerName) : Localization.LocalizeString("Connectivity test with Zoo server failed.", 184);
      }
      UI.Dialogs.MessageBoxWarning(UiModel.Controller, message1);
      return false;
    }
}
