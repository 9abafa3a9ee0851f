/*
 * Builds the small form shown beside each picked edge, whose G0, G1 and G2 segments run the edge
 * tether's continuity command. That sets Continuity, and the notification it raises makes the
 * command solve again. Colors and visibility are bound to the tether, so the form follows its
 * styling and appears when the command sets Visible. A label and a numeric editor swap visibility:
 * a click on the label shows the editor, and losing focus writes the value back into the label.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Tether;
using System;

namespace Commands.Commands.MultiMatch
{
    class MultiMatchTetheredForm : TetheredForm
    {
        public BrepEdgeTether viewModel = new BrepEdgeTether(null);

        SegmentedButton continuityButton = new SegmentedButton();
        /// <summary>
        /// Accepts 0.005 to 100 in steps of 0.05, shown with three decimals.
        /// </summary>
        NumericUpDownWithUnitParsing radiusControl = new NumericUpDownWithUnitParsing(true)
        {
            DecimalPlaces = 3,
            Increment = 0.05,
            MinValue = 0.005,
            MaxValue = 100.0
        };

        Label textLabel = new Label();
        Panel labelPanel = new Panel();

        public MultiMatchTetheredForm(MultiMatchEdgeTether viewModel) : base(viewModel)
        {
            Width = 80;
            Height = 40;

            // The tether needs the form size to position the form next to its edge.
            viewModel.FormWidth = this.Width;
            viewModel.FormHeight = this.Height;
            textLabel.BackgroundColor = Colors.Transparent;
            textLabel.MouseWheel += TextLabel_MouseWheel;
            LostFocus += TetheredForm_LostFocus;

            var panelWithBorder = new PanelWithBorder()
            {
                BorderColor = ApplicationSettings.AppearanceSettings.TrackingColor.ToEto(),
                BorderThickness = 1,
                BackgroundColor = ApplicationSettings.AppearanceSettings.ViewportBackgroundColor.ToEto(),
            };
            // These bindings make colors follow the tether's BackgroundColor and ForegroundColor
            // rather than the initial appearance settings.
            panelWithBorder.BindDataContext<PanelWithBorder, Tether, Color>(c => c.BackgroundColor, m => m.BackgroundColor);
            panelWithBorder.BindDataContext<PanelWithBorder, Tether, Color>(c => c.BorderColor, m => m.ForegroundColor);
            radiusControl.BindDataContext<NumericUpDownWithUnitParsing, Tether, Color>(c => c.TextColor,
                           m => m.ForegroundColor);
            textLabel.BindDataContext<Label, Tether, Color>(c => c.TextColor, m => m.ForegroundColor);
            // The form stays hidden until the command sets the tether's Visible to true.
            this.BindDataContext<MultiMatchTetheredForm, Tether, bool>(c => c.Visible, m => m.Visible);

            // CommandParameter is the value Execute receives; for example, clicking G1 sets
            // Continuity to G1.
            var gZero = new ButtonSegmentedItem { Text = "G0", Command = viewModel.ContinuityCommand, CommandParameter = Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption.G0 };
            var gOne = new ButtonSegmentedItem { Text = "G1", Command = viewModel.ContinuityCommand, CommandParameter = Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption.G1 };
            var gTwo = new ButtonSegmentedItem { Text = "G2", Command = viewModel.ContinuityCommand, CommandParameter = Rhino.Geometry.NurbsMultiMatcher.EdgeContinuityOption.G2 };
            continuityButton.Items.Add(gZero);
            continuityButton.Items.Add(gOne);
            continuityButton.Items.Add(gTwo);
            continuityButton.SelectionMode = SegmentedSelectionMode.Single;

            labelPanel.Padding = new Padding(3, 2);
            labelPanel.Content = textLabel;
            labelPanel.MouseWheel += TextLabel_MouseWheel;

            MouseWheel += TextLabel_MouseWheel;

            var layout = new StackLayout
            {
                Orientation = Orientation.Vertical,
                Items = { continuityButton },
                BackgroundColor = Colors.Transparent
            };
            layout.MouseWheel += TextLabel_MouseWheel;
            textLabel.Visible = true;
            textLabel.MouseDown += TextLabel_MouseDown;
            radiusControl.Visible = false;
            panelWithBorder.Content = layout;
            Content = panelWithBorder;
        }

        private void TextLabel_MouseWheel(object sender, MouseEventArgs e)
        {
            // Leaving the event unhandled lets wheel input keep propagating past the form.
            e.Handled = false;
        }

        void TetheredForm_LostFocus(object sender, EventArgs e)
        {
            // The "#0.000" format turns 0.05 into "0.050" and 12.5 into "12.500".
            textLabel.Text = radiusControl.Value.ToString("#0.000");
            labelPanel.Visible = true;
            radiusControl.Visible = false;
        }

        void RadiusControl_LostFocus(object sender, EventArgs e)
        {

        }

        void TextLabel_MouseDown(object sender, Eto.Forms.MouseEventArgs e)
        {
            // Hides the label and shows the editor in its place, then focuses the editor so typing
            // goes straight into it.
            labelPanel.Visible = false;
            radiusControl.Visible = true;
            radiusControl.Focus();
        }
    }
}
