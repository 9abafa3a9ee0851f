/*
 * A small on-screen form, tethered to a fillet edge, that shows the radius as text and turns into
 * an editable numeric field when clicked. Its colors and visibility are bound to the Tether given
 * as its DataContext, and the numeric value is bound two-way to the tether's Radius. Clicking the
 * label hides the label panel and focuses the numeric field. When the form loses focus, the label
 * text is refreshed from the field and the label comes back.
 */
namespace Commands.Commands.FilletEdge
{
    using Eto.Drawing;
    using Eto.Forms;
    using Rhino;
    using Rhino.UI;
    using Rhino.UI.Controls;
    using Rhino.UI.Tether;
    internal class FilletEdgeTetheredForm : TetheredForm
    {
        /// <summary>
        /// This field is separate from the constructor's viewModel parameter, which hides it inside
        /// the constructor.
        /// </summary>
        public EdgeRadiusTether viewModel = new EdgeRadiusTether(null);
        /// <summary>
        /// Values are held between 0.005 and 100, shown to three decimals and stepped by 0.05.
        /// </summary>
        NumericUpDownWithUnitParsing radiusControl = new NumericUpDownWithUnitParsing(allowNegative: true)
        {
            DecimalPlaces = 3,
            Increment = 0.05,
            MinValue = 0.005,
            MaxValue = 100
        };
        Label textLabel = new Label();
        Panel labelPanel = new Panel();
        public FilletEdgeTetheredForm(Tether viewModel) : base (viewModel)
        {
            Width = 50;
            Height = 20;

            // Here viewModel is the parameter, so the tether passed in receives the form's 50 by
            // 20 size.
            viewModel.FormWidth = Width;
            viewModel.FormHeight = Height;
            textLabel.BackgroundColor = Colors.Transparent;
            textLabel.MouseWheel += TextLabel_MouseWheel;
            radiusControl.LostFocus += RadiusControl_LostFocus;
            LostFocus += TetheredForm_LostFocus;
            var panel = new PanelWithBorder
            {
                BorderColor = Rhino.ApplicationSettings.AppearanceSettings.TrackingColor.ToEto(),
                BorderThickness = 1,
                BackgroundColor = Rhino.ApplicationSettings.AppearanceSettings.ViewportBackgroundColor.ToEto(),
            };
           
            radiusControl.BackgroundColor = Colors.Transparent;

            // The value is bound to Radius both by property name and by expression, and both
            // bindings target the same pair of properties.
            radiusControl.BindDataContext<double>("Value", "Radius", DualBindingMode.TwoWay, 1, 1);
            radiusControl.BindDataContext(c => c.Value, (EdgeRadiusTether m) => m.Radius);
            panel.BindDataContext(c => c.BackgroundColor, (Tether m) => m.BackgroundColor);
            panel.BindDataContext(c => c.BorderColor, (Tether m) => m.ForegroundColor);
            radiusControl.BindDataContext(c => c.TextColor, (Tether m) => m.ForegroundColor);
            textLabel.BindDataContext(c=>c.TextColor, (Tether m) => m.ForegroundColor);
            // Visibility follows the tether, so hiding the tether hides the form.
            BindDataContext(c => c.Visible, (Tether m) => m.Visible);

            labelPanel.Padding = new Padding(3, 2);
            labelPanel.Content = textLabel;
            labelPanel.MouseWheel += TextLabel_MouseWheel;

            MouseWheel += TextLabel_MouseWheel;
            var layout = new StackLayout
            {
                Orientation = Orientation.Vertical,
                BackgroundColor = Colors.Transparent,
                Items =
                {
                    labelPanel,
                    radiusControl
                }
            };
            layout.MouseWheel += TextLabel_MouseWheel;
            textLabel.Visible = true;
            textLabel.MouseDown += TextLabel_MouseDown;
            radiusControl.Visible = false;
            panel.Content = layout;


            Content = panel;
            // The label shows the value to three places with at least one integer digit, so 0.5
            // shows as 0.500.
            textLabel.Text = radiusControl.Value.ToString("#0.000");
        }

        private void TextLabel_MouseWheel(object sender, MouseEventArgs e)
        {
            // The wheel event is left unhandled so that it can continue on to other handlers.
            e.Handled = false;
        }

        private void TetheredForm_LostFocus(object sender, System.EventArgs e)
        {
            textLabel.Text = radiusControl.Value.ToString("#0.000");
            // TextLabel_MouseDown hides labelPanel, not textLabel, so labelPanel is the one shown
            // again here.
            labelPanel.Visible = true;
            radiusControl.Visible = false;
        }

        private void RadiusControl_LostFocus(object sender, System.EventArgs e)
        {
        }

        private void TextLabel_MouseDown(object sender, MouseEventArgs e)
        {
            labelPanel.Visible = false;
            radiusControl.Visible = true;
            radiusControl.Focus();
        }
    }
}
