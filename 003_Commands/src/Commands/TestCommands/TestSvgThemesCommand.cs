/*
 * A hidden Rhino command opens a modal dialog of numeric steppers and one check box, each of which
 * starts from and writes back to a matching static field on ImageResources. Every change is stored
 * at once, then each tab panel dock site is walked, and the toolbar items on its four edges and
 * status bar have their icon caches cleared and are redrawn. The only shared state is those
 * ImageResources fields, and nothing here restores them when the dialog closes.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.Controls;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.TestCommands
{
    [CommandStyle(Style.Hidden)]
    public class TestSvgThemesCommand : Rhino.Commands.Command
    {
        /// <summary>
        /// The command name comes from the class name, so "TestSvgThemesCommand" with "Command"
        /// removed gives "TestSvgThemes".
        /// </summary>
        public override string EnglishName => nameof(TestSvgThemesCommand).Replace("Command", "");

        protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // The dialog is parented to the main window of the document the command runs in, and
            // ShowModal blocks until the dialog is closed.
            var ownerWindow = RhinoEtoApp.MainWindowForDocument(doc);
            new ThemeDialog().ShowModal(ownerWindow);
            // Success is returned whatever the user did, because edits are applied live and the
            // dialog has no cancel path.
            return Result.Success;
        }

        internal class ThemeDialog : Dialog
        {
            /// <summary>
            /// Each stepper is seeded from the current ImageResources value, so reopening the
            /// dialog shows the last settings. The Min and Max values bound what the user can
            /// enter, for example brightness from -255 to 255 in steps of 1.
            /// </summary>
            private NumericStepper ContrastStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.contrast, MinValue = 0, MaxValue = 6, Increment = 0.1 };
            private NumericStepper GammaStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.gamma, MinValue = 0, MaxValue = 6, Increment = 0.1 };
            private NumericStepper BrightnessStepper { get; } = new() { DecimalPlaces = 0, Value = ImageResources.brightness, MinValue = -255, MaxValue = 255, Increment = 1 };
            private NumericStepper RMultiplierStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.rMultiplier, MinValue = 0, MaxValue = 10, Increment = 0.1 };
            private NumericStepper GMultiplierStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.gMultiplier, MinValue = 0, MaxValue = 10, Increment = 0.1 };
            private NumericStepper BMultiplierStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.bMultiplier, MinValue = 0, MaxValue = 10, Increment = 0.1 };
            private NumericStepper SaturationStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.saturation, MinValue = 0, MaxValue = 6, Increment = 0.1 };
            private NumericStepper OpacityStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.opacity, MinValue = 0, MaxValue = 10, Increment = 0.1 };
            private NumericStepper HueShiftStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.hueShift, MinValue = -180, MaxValue = 180, Increment = 0.1 };
            /// <summary>
            /// Tint color is chosen as a whole number from 0 to 1 and is cast to int when stored.
            /// </summary>
            private NumericStepper TintColorStepper { get; } = new() { DecimalPlaces = 0, Value = ImageResources.tintColor, MinValue = 0, MaxValue = 1, Increment = 1 };
            private NumericStepper TintStrengthStepper { get; } = new() { DecimalPlaces = 2, Value = ImageResources.tintStrength, MinValue = 0, MaxValue = 1, Increment = 0.01 };
            private CheckBox InvertBox { get; } = new() { Checked = ImageResources.invert };

            public ThemeDialog()
            {
                // Property initializers have already set every control's starting value before
                // this runs. Attaching the handlers afterwards means that seeding does not write
                // back or trigger a refresh.
                InitLayout();
                InitBindings();
            }

            private void InitLayout()
            {
                var layout = new DynamicLayout();
                // The padding is 6 pixels around the block, with 6 by 6 spacing between rows and
                // cells.
                layout.BeginVertical(new Padding(6), new Size(6, 6));
                layout.AddRow("Contrast", ContrastStepper);
                layout.AddRow("Gamma", GammaStepper);
                layout.AddRow("Brightness", BrightnessStepper);
                layout.AddRow("RMultiplier", RMultiplierStepper);
                layout.AddRow("GMultiplier", GMultiplierStepper);
                layout.AddRow("BMultiplier", BMultiplierStepper);
                layout.AddRow("Saturation", SaturationStepper);
                layout.AddRow("Opacity", OpacityStepper);
                layout.AddRow("HueShift", HueShiftStepper);
                layout.AddRow("TintColor", TintColorStepper);
                layout.AddRow("TintStrength", TintStrengthStepper);
                layout.AddRow("Invert", InvertBox);
                
                layout.EndVertical();

                Content = layout;

                this.UseRhinoStyle();
            }

            private void InitBindings()
            {
                // Each handler writes its own field and then repaints all toolbar icons, so
                // dragging a stepper triggers one full refresh per value change.
                ContrastStepper.ValueChanged += (s, e) => { ImageResources.contrast = ContrastStepper.Value; RefreshIcons(); };
                GammaStepper.ValueChanged += (s, e) => { ImageResources.gamma = GammaStepper.Value; RefreshIcons(); };
                // With 0 decimal places and an increment of 1 the value should be whole, and any
                // fraction is truncated by the cast.
                BrightnessStepper.ValueChanged += (s, e) => { ImageResources.brightness = (int)BrightnessStepper.Value; RefreshIcons(); };
                RMultiplierStepper.ValueChanged += (s, e) => { ImageResources.rMultiplier = RMultiplierStepper.Value; RefreshIcons(); };
                GMultiplierStepper.ValueChanged += (s, e) => { ImageResources.gMultiplier = GMultiplierStepper.Value; RefreshIcons(); };
                BMultiplierStepper.ValueChanged += (s, e) => { ImageResources.bMultiplier = BMultiplierStepper.Value; RefreshIcons(); };
                SaturationStepper.ValueChanged += (s, e) => { ImageResources.saturation = SaturationStepper.Value; RefreshIcons(); };
                OpacityStepper.ValueChanged += (s, e) => { ImageResources.opacity = OpacityStepper.Value; RefreshIcons(); };
                HueShiftStepper.ValueChanged += (s, e) => { ImageResources.hueShift = HueShiftStepper.Value; RefreshIcons(); };
                TintColorStepper.ValueChanged += (s, e) => { ImageResources.tintColor = (int)TintColorStepper.Value; RefreshIcons(); };
                TintStrengthStepper.ValueChanged += (s, e) => { ImageResources.tintStrength = TintStrengthStepper.Value; RefreshIcons(); };
                // Checked is a nullable bool, and an indeterminate (null) state is stored as
                // false.
                InvertBox.CheckedChanged += (s, e) => { ImageResources.invert = InvertBox.Checked ?? false; RefreshIcons(); };
            }

            /// <summary>
            /// RefreshIcons is static and reads nothing from the dialog. The new settings reach the
            /// icons only through the ImageResources fields that the handlers set before calling
            /// it.
            /// </summary>
            private static void RefreshIcons()
            {
                var dockSites = TabPanelDockSites.GetDockSites();
                var icons = new List<ToolBarControlItem>();

                foreach (var site in dockSites)
                {
                    // OfType keeps only direct children that are toolbar control items, so other
                    // controls and nested items are not collected.
                    icons.AddRange(site.Top.Control.Children.OfType<ToolBarControlItem>());
                    icons.AddRange(site.Left.Control.Children.OfType<ToolBarControlItem>());
                    icons.AddRange(site.Right.Control.Children.OfType<ToolBarControlItem>());
                    icons.AddRange(site.Bottom.Control.Children.OfType<ToolBarControlItem>());
                    icons.AddRange(site.StatusBar.Children.OfType<ToolBarControlItem>());
                }

                foreach (var icon in icons)
                {
                    // The cache is cleared before invalidating, so the repaint regenerates each
                    // icon with the new settings instead of reusing the cached image. Passing true
                    // to Invalidate also invalidates child controls.
                    icon.ClearIconCache();
                    icon.Invalidate(true);
                }
            }

        }
    }
}
