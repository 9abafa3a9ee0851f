/*
 * Floating utility window whose single slider edits an integer stored in Rhino's application
 * settings under the name passed to the constructor, limited to 16 through 24.
 */
using static Rhino.PersistentSettings;
using Rhino.UI;
using Eto.Forms;
using Eto.Drawing;

namespace Commands.Commands.Developer
{
    public class TopRowButtonsForm : FloatingForm
    {
        public TopRowButtonsForm(string settingName)
        {
            this.Title = "Set Top Row Buttons Size";
            this.UseRhinoStyle();
            this.WindowStyle = WindowStyle.Utility;
            this.Width = 300;

            Rhino.UI.Controls.Slider slider = new Rhino.UI.Controls.Slider(null, false) { Decimals = 0, Increment = 1, DisplayRange = true, BallMarker = false, DrawBarColor = false, ShowSettings = false };
            slider.SetMinMax(16, 24);

              slider.PropertyChanged += (sender, e) =>
              {
                  // On every slider change the named entry is added, hidden from the settings user
                  // interface and then given the slider value, truncated to an int.
                  RhinoAppSettings.AddChild(settingName);
                  RhinoAppSettings.HideSettingFromUserInterface(settingName);
                  RhinoAppSettings.SetInteger(settingName, (int)(slider.Value1.Value));
              };

              // The default of 16 matches the slider minimum when nothing has been stored yet.
              slider.Value1 = RhinoAppSettings.GetInteger(settingName, 16);

            DynamicLayout layout = new DynamicLayout
            {
                Padding = 10,
                Spacing = new Size(5, 5)
            };

            layout.AddRow(new Label { Text = "Button Size:" });

            layout.AddRow(slider);
            layout.AddRow((Control[])null);

            this.Content = layout;
        }
    }
}
