/*
 * Builds a fixed-size Eto dialog that edits an IsophoteDisplayViewModel, which it also sets as its
 * DataContext. The mode dropdown and the transparency checkbox are bound two-way to the view
 * model. Each slider pushes its value into the view model through its own PropertyChanged handler,
 * converting between the slider scale and the model's units. The preset dropdown calls
 * SetCannedMode, which writes the view model first and then moves the sliders to match. A static
 * flag applies a default preset only to the first dialog built in the process; later dialogs keep
 * the view model's current values and only restore which colour swatches are shown.
 */
using System;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.Internal.TabPanels.Controls;
using Slider = Rhino.UI.Controls.Slider;

namespace Commands.Commands.Zebra;

internal class Zebra2Dialog : CommandDialog
{
    /// <summary>
    /// Static, so it is shared by every instance: it is false only until the first dialog's
    /// constructor runs, which is the one that applies the default preset.
    /// </summary>
    private static bool _runOnce;
    /// <summary>
    /// The view model that every control in this dialog reads from and writes to; SetCannedMode
    /// also uses it outside the constructor.
    /// </summary>
    private IsophoteDisplayViewModel _vm;
    private Slider _frequency;
    private Slider _gapsize;
    private Slider _falloff;
    private Slider _rotation;
    private Slider _colorcount;
    private Button _pickButton;

    public Zebra2Dialog(RhinoDoc doc)
    {
        _vm = new IsophoteDisplayViewModel(doc);
        DataContext = _vm;
        var vm = _vm;
        Title = "Zebra2";
        MinimumSize = new Eto.Drawing.Size(300, 350);
        Resizable = false;
        Minimizable = false;
        Maximizable = false;
        RhinoEtoExtensions.UseRhinoStyle(this);
        Padding = new Eto.Drawing.Padding(7);
        AutoSize = true;
        var selectmode = new DropDown();
        selectmode.Items.Add("Off");
        selectmode.Items.Add("Directional Light");
        selectmode.Items.Add("Directional Light xy");
        selectmode.Items.Add("Directional Light dots");
        selectmode.Items.Add("Directional Light (camera x)");
        selectmode.Items.Add("Directional Light (camera y)");
        selectmode.Items.Add("Directional Light (camera xy)");
        selectmode.Items.Add("Directional Light (camera dots)");
        selectmode.Items.Add("Directional Light (camera z)");
        selectmode.Items.Add("Point Light");
        selectmode.Items.Add("Point Light (camera position)");
        selectmode.Items.Add("Cylinder");
        selectmode.Items.Add("Directional Distance");
        selectmode.Items.Add("Directional Distance (camera)");
        // The item order defines the index stored in SelectedModeIndex: "Off" is 0 and the last
        // entry is 13. Reordering, inserting or removing items changes which mode each index
        // selects.
        selectmode.SelectedIndexBinding.BindDataContext(Binding.Property((IsophoteDisplayViewModel m) => m.SelectedModeIndex), DualBindingMode.TwoWay);
        // Band count runs from 0 to 360 with no decimals, so the cast to int in the handler drops
        // nothing.
        _frequency = new Slider(null) { Decimals = 0 };
        _frequency.SetMinMax(0, 360);
        // Each slider gets its starting value before its handler is attached, so this assignment
        // does not write back into the view model.
        _frequency.Value1 = vm.BandCount;
        _frequency.PropertyChanged += (s, e) =>
         {
             if (s is Slider sl)
             {
                 if (sl.Value1.HasValue && e.PropertyName == "Value1")
                 {
                     vm.BandCount = (int)sl.Value1.Value;
                 }
             }
         };
        _gapsize = new Slider(null, reverse: true) { Decimals = 0 };
        _gapsize.Value1 = (1 - vm.GapSize) * 100;
        _gapsize.PropertyChanged += (s, e) =>
         {
             if (s is Slider sl)
             {
                 if (sl.Value1.HasValue && e.PropertyName == "Value1")
                 {
                     vm.GapSize = 1 - sl.Value1.Value / 100;
                 }
             }
         };
        _falloff = new Slider(null, reverse: true) { Decimals = 0 };
        _falloff.Value1 = (vm.Falloff - 0.03) * 200;
        _falloff.PropertyChanged += (s, e) =>
         {
             if (s is Slider sl)
             {
                 if (sl.Value1.HasValue && e.PropertyName == "Value1")
                 {
                     vm.Falloff = 0.03 + sl.Value1.Value / 200;
                 }
             }
         };
        _rotation = new Slider(null) { Decimals = 0 };
        // Rotation is limited to −90..90 degrees and is passed through unchanged.
        _rotation.SetMinMax(-90, 90);
        _rotation.Value1 = vm.RotationDegrees;
        _rotation.PropertyChanged += (s, e) =>
         {
             if (s is Slider sl)
             {
                 if (sl.Value1.HasValue && e.PropertyName == "Value1")
                 {
                     vm.RotationDegrees = sl.Value1.Value;
                 }
             }
         };
        var colors = new ColorDrawable[10];
        // Makes every swatch visible, then hides those at index count and above. For a count of 3,
        // swatches 0–2 stay visible and 3–9 are hidden. The count slider's 1–10 range keeps count
        // inside the array.
        void visColor(int count)
        {
            for (int i = 9; i >= 0; i--)
            {
                colors[i].Visible = true;
            }
            for (int i = 9; i >= count; i--)
            {
                colors[i].Visible = false;
            }
            // Invalidate is called because the number of visible rows changes.
            this.Invalidate();
        }
        _colorcount = new Slider(null) { Decimals = 0 };
        // The upper bound of 10 matches the size of the colors array.
        _colorcount.SetMinMax(1, 10);
        _colorcount.Value1 = vm.UsedColorCount;
        _colorcount.PropertyChanged += (s, e) =>
         {
             if (s is Slider sl)
             {
                 if (sl.Value1.HasValue && e.PropertyName == "Value1")
                 {
                     vm.UsedColorCount = (int)sl.Value1.Value;
                     visColor((int)sl.Value1.Value);
                 }
             }
         };
        colors[0] = new ColorDrawable("Color0", 1, 16);
        colors[1] = new ColorDrawable("Color1", 1, 16);
        colors[2] = new ColorDrawable("Color2", 1, 16);
        colors[3] = new ColorDrawable("Color3", 1, 16);
        colors[4] = new ColorDrawable("Color4", 1, 16);
        colors[5] = new ColorDrawable("Color5", 1, 16);
        colors[6] = new ColorDrawable("Color6", 1, 16);
        colors[7] = new ColorDrawable("Color7", 1, 16);
        colors[8] = new ColorDrawable("Color8", 1, 16);
        colors[9] = new ColorDrawable("Color9", 1, 16);
        for (int i = 0; i < colors.Length; i++)
        {
            colors[i].AllowAlpha = true;
            colors[i].FullWidth = true;
        }
        var colorGap = new ColorDrawable("ColorGap", 1, 1) { AllowAlpha = true, FullWidth = true };
        var transparent = new CheckBox();
        // DiscardGap is a bool, while CheckBox.Checked is bool?. The conversion treats the
        // indeterminate (null) state as unchecked.
        transparent.CheckedBinding.BindDataContext(Binding.Property((IsophoteDisplayViewModel m) => m.DiscardGap).Convert(v => (bool?)v, v => v ?? false), DualBindingMode.TwoWay);
        _pickButton = new Button { Text = Localization.LocalizeString("Select", 1461) };
        // Stays hidden until the mode changes to one the vm.PropertyChanged handler below makes
        // visible. The mode set during construction is applied before that handler exists.
        _pickButton.Visible = false;
        _pickButton.Click += (s, e) =>
         {
             EtoExtensions.PushPickButton(this, (a, b) =>
             {
                 // The first point is always requested. What happens next depends on the current
                 // DrawMode, and in modes without a case here the point is discarded.
                 if (RhinoGet.GetPoint("Point", false, out var point) == Rhino.Commands.Result.Success)
                 {
                     switch (vm.DrawMode)
                     {
                         case IsoDrawMode.Directional:
                         case IsoDrawMode.Directional2:
                         case IsoDrawMode.Directional2Camera:
                             {
                                 // A second pick, with a rubber-band line from the first point,
                                 // defines the direction.
                                 var gp = new GetPoint();
                                 gp.SetCommandPrompt("Direction");
                                 gp.DrawLineFromPoint(point, false);
                                 if (gp.Get() == GetResult.Point)
                                 {
                                     // The direction is the unitized difference between the two
                                     // points. Picking (0,0,0) and then (3,4,0) gives (0.6,0.8,0).
                                     // If the second pick is cancelled, Direction is left as it
                                     // was.
                                     var dir = gp.Point() - point;
                                     dir.Unitize();
                                     vm.Direction = dir;
                                 }
                                 break;
                             }
                         case IsoDrawMode.Point:
                             {
                                 // In Point mode the single picked location is stored directly.
                                 vm.Point = point;
                                 break;
                             }
                     }
                 }
             });
         };
        // Handles only SelectedModeIndex changes and reads DrawMode afterwards. The button appears
        // with the label "Direction" for Directional, Directional2 and Directional2Camera, and
        // with "Point" for Point mode. Every other mode hides it.
        vm.PropertyChanged += (s, e) =>
         {
             if (e.PropertyName.Equals("SelectedModeIndex"))
             {
                 switch (vm.DrawMode)
                 {
                     case IsoDrawMode.Directional:
                         {
                             _pickButton.Visible = true;
                             _pickButton.Text = "Direction";
                             break;
                         }
                     case IsoDrawMode.Cylindrical:
                         {
                             _pickButton.Visible = false;
                             break;
                         }
                     case IsoDrawMode.Slanted:
                         {
                             _pickButton.Visible = false;
                             break;
                         }
                     case IsoDrawMode.Radial:
                         {
                             _pickButton.Visible = false;
                             break;
                         }
                     case IsoDrawMode.Point:
                         {
                             _pickButton.Visible = true;
                             _pickButton.Text = "Point";
                             break;
                         }
                     case IsoDrawMode.CameraDirection:
                         {
                             _pickButton.Visible = false;
                             break;
                         }
                     case IsoDrawMode.Directional2:
                         {
                             _pickButton.Visible = true;
                             _pickButton.Text = "Direction";
                             break;
                         }
                     case IsoDrawMode.Directional2Camera:
                         {
                             _pickButton.Visible = true;
                             _pickButton.Text = "Direction";
                             break;
                         }
                     case IsoDrawMode.Distance:
                         {
                             _pickButton.Visible = false;
                             break;
                         }
                     default:
                         {
                             _pickButton.Visible = false;
                             break;
                         }
                 }
             }
         };
        var presets = new DropDown();
        presets.Items.Add("None");
        presets.Items.Add("Zebra Vertical");
        presets.Items.Add("Zebra Horizontal");
        presets.Items.Add("Auto Show");
        presets.Items.Add("Candy Cane");
        presets.Items.Add("Rainbow");
        presets.Items.Add("Transparent Background");
        presets.Items.Add("Lines Plan");
        presets.Items.Add("Leopard");
        presets.SelectedIndex = 0;
        // The switch matches the displayed text, so renaming an item requires renaming its case.
        // "None" has no case and leaves the settings untouched.
        presets.SelectedValueChanged += (s, e) =>
         {
             string val = presets.SelectedValue.ToString();
             switch (val)
             {
                 case "Zebra Vertical":
                     {
                         // The arguments are: mode, band count, gap size as a slider percent, gap
                         // colour, whether to discard the gap, falloff on the slider scale, and
                         // band colour or colours.
                         SetCannedMode(IsoDrawMode.Cylindrical, 40, 50, Eto.Drawing.Colors.Black, false, 0, Eto.Drawing.Colors.White);
                         break;
                     }
                 case "Zebra Horizontal":
                     {
                         SetCannedMode(IsoDrawMode.Slanted, 40, 50, Eto.Drawing.Colors.Black, false, 0, Eto.Drawing.Colors.White);
                         break;
                     }
                 case "Auto Show":
                     {
                         SetCannedMode(IsoDrawMode.Directional2, 50, 5, Eto.Drawing.Color.FromArgb(0, 0, 0, 140), false, 10, Eto.Drawing.Colors.White);
                         break;
                     }
                 case "Candy Cane":
                     {
                         var bandColors = new Eto.Drawing.Color[2] { Eto.Drawing.Colors.White, Eto.Drawing.Color.FromArgb(255, 200, 200, 255) };
                         // Two band colours, so the colour count slider moves to 2 and two
                         // swatches stay visible.
                         SetCannedMode(IsoDrawMode.Directional, 50, 60, Eto.Drawing.Color.FromArgb(100, 243, 100, 100), false, 10, bandColors);
                         break;
                     }
                 case "Rainbow":
                     {
                         var bandColors = new Eto.Drawing.Color[7] {Eto.Drawing.Colors.Red, Eto.Drawing.Colors.Orange, Eto.Drawing.Colors.Yellow, Eto.Drawing.Colors.Green, Eto.Drawing.Colors.Blue, Eto.Drawing.Colors.Indigo, Eto.Drawing.Colors.Violet};
                         // A falloff of 50 maps to 0.03 + 50/200 = 0.28, and the seven colours set
                         // the count slider to 7.
                         SetCannedMode(IsoDrawMode.Radial, 50, 65, Eto.Drawing.Color.FromArgb(255, 210, 127, 80), false, 50, bandColors);
                         break;
                     }
                 case "Transparent Background":
                     {
                         SetCannedMode(IsoDrawMode.Directional2, 50, 5, Eto.Drawing.Color.FromArgb(0, 0, 0, 190), true, 10, Eto.Drawing.Colors.White);
                         break;
                     }
                 case "Lines Plan":
                     {
                         // A falloff of 0.01 is below the slider's whole-number display and maps
                         // to 0.03005.
                         SetCannedMode(IsoDrawMode.Distance, 50, 20, Eto.Drawing.Colors.White, true, 0.01, Eto.Drawing.Colors.Black);
                         break;
                     }
                 case "Leopard":
                     {
                         SetCannedMode(IsoDrawMode.Electrophoresis, 35, 60, Eto.Drawing.Color.FromArgb(230, 198, 106, 255), false, 10, Eto.Drawing.Colors.Black);
                         break;
                     }
             }
         };
        var layout = new TableLayout { Spacing = new Eto.Drawing.Size(4, 4) };
        layout.Rows.Add(new TableRow("Preset", presets));
        layout.Rows.Add(new TableRow(new LabelSeparator()));
        layout.Rows.Add(new TableRow("Mode", selectmode));
        // A null cell leaves the label column empty so the button lines up with the controls above
        // it.
        layout.Rows.Add(new TableRow(null, _pickButton));
        layout.Rows.Add(new TableRow("Frequency", _frequency));
        layout.Rows.Add(new TableRow("Rotation", _rotation));
        layout.Rows.Add(new TableRow("Size", _gapsize));
        layout.Rows.Add(new TableRow("Fade", _falloff));
        layout.Rows.Add(new TableRow(new LabelSeparator()));
        layout.Rows.Add(new TableRow("Background", colorGap));
        layout.Rows.Add(new TableRow("Transparent", transparent));
        layout.Rows.Add(new TableRow(new LabelSeparator()));
        layout.Rows.Add(new TableRow("Color Count", _colorcount));
        layout.Rows.Add(new TableRow(null, colors[0]));
        layout.Rows.Add(new TableRow(null, colors[1]));
        layout.Rows.Add(new TableRow(null, colors[2]));
        layout.Rows.Add(new TableRow(null, colors[3]));
        layout.Rows.Add(new TableRow(null, colors[4]));
        layout.Rows.Add(new TableRow(null, colors[5]));
        layout.Rows.Add(new TableRow(null, colors[6]));
        layout.Rows.Add(new TableRow(null, colors[7]));
        layout.Rows.Add(new TableRow(null, colors[8]));
        layout.Rows.Add(new TableRow(null, colors[9]));
        // The trailing null row takes up leftover height so the rows above keep their natural
        // size.
        layout.Rows.Add(null);
        Content = layout;
        if (!_runOnce)
        {
            _runOnce = true;
            // These are the same settings as the "Zebra Horizontal" preset, but the preset
            // dropdown still shows "None".
            SetCannedMode(IsoDrawMode.Slanted, 40, 50, Eto.Drawing.Colors.Black, false, 0, Eto.Drawing.Colors.White);
            this.Invalidate();
        }
        else
        {
            // Restores swatch visibility from the count slider, whose value came from
            // vm.UsedColorCount. The constructor never raises that slider's handler in this
            // branch.
            visColor((int)_colorcount.Value1.Value);
        }
    }

    /// <summary>
    /// Wraps the single colour in a one-element array, so a preset that uses it sets the colour
    /// count to 1.
    /// </summary>
    private void SetCannedMode(IsoDrawMode mode, int bandCount, double gapSize, Eto.Drawing.Color gapColor, bool discardGap, double falloff, Eto.Drawing.Color color)
    {
        var colors = new Eto.Drawing.Color[] { color };
        SetCannedMode(mode, bandCount, gapSize, gapColor, discardGap, falloff, colors);
    }

    /// <summary>
    /// Writes the view model first, then the sliders. Any slider handlers that fire convert the
    /// slider values back to the same model values, so the two stay in step; the rotation slider
    /// also returns to 0. gapSize and falloff are on the slider scale and are converted here the
    /// same way the handlers convert them.
    /// </summary>
    private void SetCannedMode(IsoDrawMode mode, int bandCount, double gapSize, Eto.Drawing.Color gapColor, bool discardGap, double falloff, Eto.Drawing.Color[] colors)
    {
        // Redraw is turned off during the burst of property changes and turned back on at the end.
        _vm.EnableRedraw(false);
        _vm.SetDrawMode(mode);
        _vm.BandCount = bandCount;
        _vm.GapSize = 1 - gapSize / 100;
        _vm.ColorGap = gapColor;
        _vm.DiscardGap = discardGap;
        _vm.Falloff = 0.03 + falloff / 200;
        _vm.SetBandColors(colors);
        _frequency.Value1 = bandCount;
        _gapsize.Value1 = gapSize;
        _falloff.Value1 = falloff;
        _colorcount.Value1 = colors.Length;
        _rotation.Value1 = 0;
        // Directional2 presets also reset the light direction to +X, so a direction picked earlier
        // does not carry into the preset.
        if (mode == IsoDrawMode.Directional2)
        {
            _vm.Direction = new Rhino.Geometry.Vector3d(1.0, 0.0, 0.0);
        }
        _vm.EnableRedraw(true);
    }
}
