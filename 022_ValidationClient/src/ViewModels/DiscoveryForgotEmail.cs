/*
 * Tells the user the license key is in use by another email address and offers to send a recovery
 * email. Clicking the button runs RequestEmail, which gathers the key, the registered email, and
 * device, version and user identifiers into a ForgotEmailBody. It posts that body as JSON through
 * ForgotEmailWebRequest and shows a success or failure message. On success the step pops itself
 * off the controller; on failure it stays, so the user can try again. The Next button carries the
 * back text and also pops the step.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using Control = Eto.Forms.Control;

namespace ValidationClient.ViewModels
{
    internal class DiscoveryForgotEmail : BaseValidationStep
    {
        /// <summary>
        /// Chains to the one-argument constructor, then stores the next step.
        /// </summary>
        public DiscoveryForgotEmail(LicenseUiModel uiModel, BaseValidationStep nextStep)
          : this(uiModel)
        {
            NextStep = nextStep;
        }

        public DiscoveryForgotEmail(LicenseUiModel uiModel)
          : base(uiModel)
        {
            AgreesToEula = true;
            ShowDiscoveryModeOptions = true;
            Title = Localization.LocalizeString("Forgot Validation Email", 486);
            // Only the Next button text is set, and it uses the default back text, because
            // OnNextButtonClicked pops back instead of advancing.
            NextButtonText = DefaultBackButtonText;
        }

        public BaseValidationStep NextStep { get; set; }

        public override Control GetMainContent()
        {
            var imageView = new ImageView
                {Image = Icons.TryGet(ResourceIds.LicenseDiscovery_sendemailPng, new Size(64, 64))};
            // The {0} slot puts the key on its own line between the two sentences.
            // UiModel.License.Data must be non-null here, or building the content throws.
            var format = Localization.LocalizeString("The license key\n{0}\nis currently in use by another email address.", 29);
            var str = string.Format(format, UiModel.License.Data.ProductLicense);
            var label1 = new Label {Text = str, Wrap = WrapMode.Word, TextAlignment = MessageTextAlignment};
            var startTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Padding = new Padding(0, 50, 0, 20),
                Rows =
                {
                    new TableRow(new TableCell(imageView), new TableCell(label1))
                }
            };
            const string text = "Send Recovery Email...";
            var localizeString1 = Localization.LocalizeString(text, 595);
            var button = new Button
            {
                Text = localizeString1,
                Image = Icons.TryGet(ResourceIds.LicenseDiscovery_sendemailPng, new Size(24, 24))
            };
            // Sending runs synchronously inside the click, so the UI waits for the request, for up
            // to the 5000 ms timeout set in ForgotEmailWebRequest.
            button.Click += (sender, args) => RequestEmail();
            var buttonTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Padding = new Padding(20),
                Rows = {new TableRow(new TableCell(button))}
            };

            // The trailing empty label scales in height and absorbs spare space, which keeps the
            // message and button at the top.
            var mainTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Rows =
                {
                    new TableRow(new TableCell(startTable)),
                    new TableRow(new TableCell(buttonTable)),
                    new TableRow(new TableCell(new Label()))
                        {
                            ScaleHeight = true
                        }
                }
            };
            return mainTable;
        }

        /// <summary>
        /// Returning true after Pop marks the click as handled. The step leaves the stack rather
        /// than moving forward.
        /// </summary>
        public override bool OnNextButtonClicked()
        {
            Controller.Pop();
            return true;
        }

        private void RequestEmail()
        {
            var deviceName = HostUtils.DeviceName;
            var deviceId = HostUtils.DeviceId.ToString();
            var version = RhinoApp.Version.ToString();
            var userId = Analytics.UserId.ToString();
            // ClientName is fixed. The other fields come from the host, the app version, analytics
            // and the license data, and the identifiers are turned into text with ToString.
            var body = new ForgotEmailBody
            {
                CDKey = UiModel.License.Data.ProductLicense,
                Email = UiModel.License.Data.RegisteredEmail,
                DeviceName = deviceName,
                DeviceId = deviceId,
                ClientName = "Rhino",
                ClientVersion = version,
                UserId = userId
            };
            // On success an information message is shown and the step pops. The return skips the
            // error dialog below.
            if (ForgotEmailWebRequest(body))
            {
                var localizeString1 = Localization.LocalizeString("Recovery email sent successfully.", 30);
                var localizeString2 = Localization.LocalizeString("Forgot email", 591);
                Dialogs.ShowMessage(null, localizeString1, localizeString2, ShowMessageButton.OK, ShowMessageIcon.Information, ShowMessageDefaultButton.Button1, ShowMessageOptions.TopMost, ShowMessageMode.ApplicationModal);
                Controller.Pop();
                return;
            }
            // On failure the step stays open. The error dialog uses the same button, icon and
            // modality as the success dialog.
            var localizeString3 = Localization.LocalizeString("An error occurred sending the email notification", 597);
            var localizeString4 = Localization.LocalizeString("Forgot email", 598);
            const ShowMessageButton button1 = ShowMessageButton.OK;
            const ShowMessageIcon icon = ShowMessageIcon.Information;
            const ShowMessageDefaultButton defaultButton = ShowMessageDefaultButton.Button1;
            const ShowMessageOptions showMessageOptions = ShowMessageOptions.TopMost;
            const ShowMessageMode mode = ShowMessageMode.ApplicationModal;
            Dialogs.ShowMessage(null, localizeString3, localizeString4, button1, icon, defaultButton, showMessageOptions, mode);
        }

        /// <summary>
        /// Returns true only if writing the body and reading the response both finish without
        /// throwing. Any exception gives false, including a timeout or an error status, which
        /// GetResponse raises as a WebException.
        /// </summary>
        private static bool ForgotEmailWebRequest(ForgotEmailBody body)
        {
            try
            {
                var settings = new JsonSerializerSettings
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    NullValueHandling = NullValueHandling.Ignore,
                    DateFormatHandling = DateFormatHandling.IsoDateFormat
                };
                var str = JsonConvert.SerializeObject(body);
                var httpWebRequest = (HttpWebRequest)WebRequest.Create(TelteRa.Network.Proxy.Route(new Uri("https://api.licensing.example/license/send-email-to-owner")));
                httpWebRequest.ContentType = "application/json";
                httpWebRequest.Accept = "application/json";
                httpWebRequest.Method = "POST";
                // This 5000 ms limit applies to each blocking call, GetRequestStream and
                // GetResponse, so a server that does not answer leads to false after about five
                // seconds.
                httpWebRequest.Timeout = 5000;
                // Accept-Language carries the culture name for the app's language setting, such as
                // en-US. An identifier that CultureInfo cannot map throws, and the method then
                // returns false.
                var cultureInfo = new CultureInfo(AppearanceSettings.LanguageIdentifier);
                httpWebRequest.Headers["Accept-Language"] = cultureInfo.Name;
                // Disposing the writer flushes and closes the request stream, which has to happen
                // before GetResponse completes the request.
                using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
                {
                    streamWriter.Write(str);
                }
                using (var streamReader = new StreamReader(((HttpWebResponse)httpWebRequest.GetResponse()).GetResponseStream()))
                {
                    var end = streamReader.ReadToEnd();
                }
                return true;
            }
            catch
            {
                return false;
            }
        }
    }

    /// <summary>
    /// Serialized by JsonConvert with default settings, so the property names become the JSON keys,
    /// such as CDKey, Email and DeviceName.
    /// </summary>
    internal class ForgotEmailBody
    {
        public string CDKey { get; set; }

        public string Email { get; set; }

        public string DeviceName { get; set; }

        public string DeviceId { get; set; }

        public string ClientName { get; set; }

        public string ClientVersion { get; set; }

        public string UserId { get; set; }
    }
}
