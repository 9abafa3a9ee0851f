/*
 * Shows a wizard step that asks for a license key under an icon and heading. On Next it either
 * pushes an account-offer step or saves the registration and closes the wizard with a Standalone
 * result. GetMainContent builds the layout and stores the key entry view in a field, and
 * OnNextButtonClicked reads that field, so the content must be built before Next can succeed. Both
 * constructors apply the same wizard flags and button texts; the two-argument one also records a
 * next step.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using Rhino.UI.Controls;
using ValidationClient.UI.Models;
using ValidationClient.UI.ViewModels;
using ValidationClient.UI.Views;
using Control = Eto.Forms.Control;

namespace ValidationClient.ViewModels
{
    internal class DiscoveryEnterNewLicenseKey : BaseValidationStep
    {
        /// <summary>
        /// Set only by GetMainContent. While it is null, OnNextButtonClicked refuses to advance.
        /// </summary>
        private EnterLicenseKeyView m_enter_license_key_view;

        /// <summary>
        /// Chains to the one-argument constructor so the shared setup runs first, then stores the
        /// next step.
        /// </summary>
        public DiscoveryEnterNewLicenseKey(LicenseUiModel uiModel, BaseValidationStep nextStep)
          : this(uiModel)
        {
            NextStep = nextStep;
        }

        public DiscoveryEnterNewLicenseKey(LicenseUiModel uiModel)
          : base(uiModel)
        {
            AgreesToEula = true;
            ShowDiscoveryModeOptions = true;
            Title = Localization.LocalizeString("Enter License Key", 531);
            BackButtonText = DefaultBackButtonText;
            NextButtonText = DefaultNextButtonText;
        }

        public BaseValidationStep NextStep { get; set; }

        public override Control GetMainContent()
        {
            var imageView = new ImageView
            {
                Image = Icons.TryGet(ResourceIds.LicenseDiscovery_enterLicenseKeyPng, new Size(64, 64))
            };
            var text = Localization.LocalizeString("Check your email for your license key", 532);
            var label1 = new Label { Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), Text = text, VerticalAlignment = VerticalAlignment.Center };
            // Header band: the icon sits in a fixed cell, and the heading's cell scales
            // horizontally so the text wraps in the remaining width.
            var startTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Padding = new Padding(0, 50, 0, 20),
                Rows =
                {
                    new TableRow(new TableCell(imageView), new TableCell(label1, true))
                    {
                        ScaleHeight = true
                    }
                }
            };
            // The entry view gets a new EnterLicenseKey built over the same UiModel this step
            // uses.
            m_enter_license_key_view = new EnterLicenseKeyView(new EnterLicenseKey(UiModel));
            var mainTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Padding = new Padding(30, 8),
                Rows =
                {
                    new TableRow(new TableCell(m_enter_license_key_view))
                }
            };

            // The header row and the trailing empty label both scale in height, so spare vertical
            // space is split between them and the entry view keeps its natural height.
            var layout = new TableLayout
            {
                Spacing = new Size(8, 8),
                Rows =
                {
                    new TableRow(new TableCell(startTable, true))
                    {
                        ScaleHeight = true
                    },
                    new TableRow(new TableCell(mainTable)),
                    new TableRow(new TableCell(new Label()))
                        {
                            ScaleHeight = true
                        },
                }
            };
            return layout;
        }

        /// <summary>
        /// Returns false to stay on this step, and true once it has moved on by pushing another
        /// step or closing the wizard.
        /// </summary>
        public override bool OnNextButtonClicked()
        {
            if (m_enter_license_key_view == null)
                return false;
            var valid = m_enter_license_key_view.Validate();
            if (!valid)
                return false;
            // The account offer appears only when all three conditions hold: the capabilities
            // include SupportsRhinoAccounts, CalledFromZoo is false, and internet access is
            // allowed. For example, with internet off the key is saved here directly.
            var license_capabilities = UiModel.ZooClientParameters.Capabilities;
            if (license_capabilities.HasFlag(LicenseCapabilities.SupportsRhinoAccounts) && !UiModel.CalledFromZoo && RhinoApp.IsInternetAccessAllowed)
            {
                Controller.Push(new OfferRhinoAccount(UiModel));
                return true;
            }
            // Only this path saves the registration and sets a result. The offer path returns
            // before either happens.
            UiModel.Registration.Save();
            UiModel.Result = LicenseUiModelResult.Standalone;
            Controller.Close();
            return true;
        }
    }
}
