/*
 * Shows an error step whose heading combines fixed server-error text, any discovery status and
 * message, and any error message, with either a stack trace box or blank filler below. The trace
 * arrives through the static StackTrace field, which is set before the step is constructed. The
 * constructor copies it into the instance and clears the static, so each trace is shown by one
 * step only.
 */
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
    internal class DiscoveryError : BaseValidationStep
    {
        public static string StackTrace;
        private readonly string m_stack_trace;

        public DiscoveryError(LicenseUiModel uiModel, BaseValidationStep nextStep)
          : this(uiModel)
        {
            NextStep = nextStep;
        }

        public DiscoveryError(LicenseUiModel uiModel)
          : base(uiModel)
        {
            // Reading the value and then nulling the static means a later DiscoveryError built
            // without setting it again shows no trace.
            m_stack_trace = StackTrace;
            StackTrace = null;
            AgreesToEula = true;
            ShowDiscoveryModeOptions = true;
            Title = Localization.LocalizeString("Oops!", 533);
            BackButtonText = DefaultBackButtonText;
            NextButtonText = DefaultNextButtonText;
        }

        public BaseValidationStep NextStep { get; set; }

        public override Control GetMainContent()
        {
            var imageView = new ImageView
            {
                Image = Icons.TryGet(ResourceIds.LicenseDiscovery_errorIconPng, new Size(64, 64))
            };
            var str = Localization.LocalizeString("The server returned an error.", 534);
            str = str + "\n" + Localization.LocalizeString("Contact sales@licensing.example for license questions.", 535);
            // When a discovery status exists, its Status and Message follow a blank line. Missing
            // Data gives empty interpolations, so with both null the text grows by just "\n\n ".
            if (UiModel?.LicenseDiscoveryStatus != null)
            {
                str += $"\n\n{UiModel?.LicenseDiscoveryStatus?.Data?.Status} {UiModel?.LicenseDiscoveryStatus?.Data?.Message}";
            }
            // The error message comes last, after another blank line, and only when it is
            // non-empty.
            if (!string.IsNullOrEmpty(UiModel?.ErrorMessage))
            {
                str = str + "\n\n" + UiModel?.ErrorMessage;
            }
            var label1 = new Label {Wrap = WrapMode.Word, Font = Fonts.HeadingFont.ToEto(), Text = str ?? "", VerticalAlignment = VerticalAlignment.Center, TextAlignment = MessageTextAlignment};
            var startTable = new TableLayout
            {
                Spacing = new Size(8, 8),
                Padding = new Padding(40, 50, 0, 10),
                Rows =
                {
                    new TableRow(new TableCell(imageView), new TableCell(label1, true))
                    {
                        ScaleHeight = true
                    }
                }
            };
            // The outer layout starts with just the header. A second row that scales in height is
            // added below, depending on whether a trace exists.
            var layout = new TableLayout {
                Spacing = new Size (8, 8),
                Rows ={new TableRow (new TableCell (startTable))}
            };
            var textArea = new TextArea();
            // With a trace, a TextArea fills the remaining height. Without one, an empty label
            // takes that space so the header stays at the top.
            if (m_stack_trace != null)
            {
                textArea.Text = m_stack_trace;
                layout.Rows.Add(new TableRow(new TableCell(textArea))
                {
                    ScaleHeight = true
                });
            }
            else
            {
                layout.Rows.Add(new TableRow(new TableCell(new Label()))
                {
                    ScaleHeight = true
                });
            }
            return layout;
        }
    }
}
