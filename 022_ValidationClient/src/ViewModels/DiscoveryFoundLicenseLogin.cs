/*
 * Tells the user a license was found for their account. Its login button closes the wizard with a
 * CloudZoo result and the login prompt skipped. The constructor reads the discovery status once
 * and keeps two things: whether an unassigned license was found, and its first location. The
 * title, the message text and an extra key-entry choice are all picked from those two fields. When
 * an unassigned license exists, a second button pushes a license key entry step.
 */
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using Rhino.UI.Controls;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using Control = Eto.Forms.Control;

namespace ValidationClient.ViewModels
{
    internal class DiscoveryFoundLicenseLogin : BaseValidationStep
    {
        /// <summary>
        /// Holds the first unassigned location, or null. A case-insensitive match against "elis"
        /// picks the title and text.
        /// </summary>
        private string m_location;
        /// <summary>
        /// Copied from the discovery status in the constructor, so the status and its Data must be
        /// non-null when the step is built.
        /// </summary>
        private bool m_unassigned_found;

        public DiscoveryFoundLicenseLogin(LicenseUiModel uiModel, BaseValidationStep nextStep)
          : this(uiModel)
        {
            NextStep = nextStep;
            BackButtonText = DefaultBackButtonText;
        }

        public DiscoveryFoundLicenseLogin(LicenseUiModel uiModel)
          : base(uiModel)
        {
            AgreesToEula = true;
            ShowDiscoveryModeOptions = true;
            m_unassigned_found = uiModel.LicenseDiscoveryStatus.Data.UnassignedLicenseFound;
            if (m_unassigned_found)
            {
                // FirstOrDefault gives null for an empty list, and the ?. chain gives null for a
                // missing one. Either way the generic "Found!" title is used.
                m_location = uiModel.LicenseDiscoveryStatus?.Data?.UnassignedLicenseLocation?.ToList().FirstOrDefault();
                // A null location gets the generic title, and a location containing "elis" in any
                // case gets the new-license title. Any other location gets no title from this
                // constructor.
                if (m_location == null)
                {
                    Title = Localization.LocalizeString("Found!", 537);
                }
                else if (m_location.ToLower().Contains("elis"))
                {
                    Title = Localization.LocalizeString("New License Found", 603);
                }
            }
            else
            {
                Title = Localization.LocalizeString("Found!", 537);
            }
            BackButtonText = DefaultBackButtonText;
        }

        public BaseValidationStep NextStep { get; set; }

        public override Control GetMainContent()
        {
            var imageView = new ImageView
            {
                Image = Icons.TryGet(ResourceIds.LicenseDiscovery_licenseFoundPng, new Size(64, 64))
            };
            var text = Localization.LocalizeString("Your account has a license ready to use.", 538);
            // The text changes only when a location is known: one containing "elis" gets the
            // purchased wording, and any other gets the evaluation wording. Otherwise the generic
            // ready message stays.
            if (m_unassigned_found && m_location != null)
            {
                if (m_location.ToLower().Contains("elis"))
                {
                    text = Localization.LocalizeString("Your purchased license is ready!\nLogin to use it.", 604);
                }
                else
                {
                    text = Localization.LocalizeString("Your evaluation is ready!\nLogin to use it.", 605);
                }
            }

            var label1 = new Label {Text = text, Wrap = WrapMode.Word, TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center};
            var startTable = new TableLayout
            {
                Padding = new Padding(20, 50, 20, 20),
                Spacing = new Size(8, 8),
                Rows =
                {
                    new TableRow(new TableCell(imageView), new TableCell(label1))
                }
            };
            // The button text joins the localized prefix and the registered email address with a
            // space.
            var localizeString1 = Localization.LocalizeString("Login as", 539);
            var button = new Button
            {
                Text = localizeString1 + " " + UiModel.Registration.EmailAddress,
                Image = Icons.TryGet(ResourceIds.LicenseDiscovery_loginPng, new Size(24, 24))
            };
            // No login happens here. The click only sets the result and SkipLoginPrompt on the
            // shared model, then closes the wizard.
            button.Click += (sender, args) =>
            {
                UiModel.Result = LicenseUiModelResult.CloudZoo;
                UiModel.SkipLoginPrompt = true;
                Controller.Close();
            };
            var buttonTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Padding = new Padding(20),
                Rows =
                {
                    new TableRow(new TableCell(button))
                }
            };
            // Added only when an unassigned license exists: an "or" label that does not scale in
            // height, then a button that pushes a DiscoveryEnterLicenseKey step built on the same
            // model.
            if (m_unassigned_found)
            {
                buttonTable.Rows.Add(new TableRow(new TableCell(new Label {Text = Localization.LocalizeString("or", 607), TextAlignment = TextAlignment.Center})) {ScaleHeight = false});
                var localizeString2 = Localization.LocalizeString("Enter a license key", 606);
                var regularButton = new Button
                {
                    Text = localizeString2,
                    Image = Icons.TryGet(ResourceIds.LicenseDiscovery_enterLicenseKeyPng, new Size(24, 24))
                };
                regularButton.Click += (sender, args) => Controller.Push(new DiscoveryEnterLicenseKey(UiModel));
                buttonTable.Rows.Add(new TableRow(new TableCell(regularButton)));
            }
            // The trailing empty label scales in height, so the header and buttons stay at the top
            // whether one or three button rows were added.
            var table = new TableLayout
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
            return table;
        }
    }
}
