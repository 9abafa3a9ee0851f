/*
 * Hidden command that opens a floating palette window, owned by the Rhino main window, showing
 * colour shades grouped by hue. A drop-down lists the hue names from a built-in table of hex
 * strings. Each selection clears the swatch column and rebuilds it with one swatch per shade.
 * GetContrastingTextColor picks a dark or light label for each swatch by computing the
 * background's relative luminance. Each swatch is a colorPatch Drawable that paints a rounded
 * fill, a border and a centred name, and clicking it copies a code snippet to the clipboard.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Eto.Forms;
using Eto.Drawing;
using System.Reflection.Emit;






/// <summary>
/// Hidden commands can still be run by typing their full name, but they do not appear in
/// command-line autocomplete.
/// </summary>
[CommandStyle(Style.Hidden)]
public class OpenColorPalette : Rhino.Commands.Command
{
    public static OpenColorPalette Instance { get; private set; }

    public OpenColorPalette()
    {
        // Rhino builds the command object when it loads the plug-in, so Instance points to that
        // single object.
        Instance = this;
    }

    public override string EnglishName => "OpenColorPalette";

    protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
    {

        // Six is the starting index into the drop-down's list of hue names.
        OpenColorPaletteApp cp = new OpenColorPaletteApp(6);
        cp.Show();
        cp.Owner = Rhino.UI.RhinoEtoApp.MainWindow;

        return Result.Success;
    }

    internal class OpenColorPaletteApp : FloatingForm
    {
       
        /// <summary>
        /// colorPanel is the column of swatches that UpdateTheme clears and refills.
        /// </summary>
        StackLayout colorPanel;
        DropDown hueSelector;
        /// <summary>
        /// Maps each hue name to its ordered list of hex shades. The keys also fill the drop-down.
        /// </summary>
        Dictionary<string, List<string>> openColorPalette;

        public OpenColorPaletteApp(int HueIndex)
        {

            Title = "Open Color Palette";
            AutoSize = true;
            ShowInTaskbar = false;
            Rhino.UI.EtoExtensions.UseRhinoStyle(this);
            // Load palette
            openColorPalette = LoadOpenColorPalette();
            // Populate hue selector
            hueSelector = new DropDown
            {
                DataStore = openColorPalette.Keys,
                Width = 100
            };

            // Each selection change rebuilds the swatches for the newly selected hue name.
            hueSelector.SelectedIndexChanged += (sender, e) => UpdateTheme(hueSelector.SelectedKey);

            colorPanel = new StackLayout
            {
                Spacing = 4
            };

            Content = new StackLayout
            {
                Padding = 8,
                Spacing = 8,
                Items =
                {
                    "Select Hue:",
                    new Panel {Padding=1,Content = hueSelector},
                    colorPanel
                }
            };
            // The initial selection is set after the layout is built, and then UpdateTheme is run
            // for that hue.
            hueSelector.SelectedIndex = HueIndex;
            UpdateTheme(hueSelector.SelectedKey);

        }
        void UpdateTheme(string selectedHue)
        {

            // Because the column is cleared first, a repeated call for the same hue replaces the
            // swatches instead of adding a second copy.
            colorPanel.Items.Clear();

            if (openColorPalette.ContainsKey(selectedHue))
            {
                var shades = openColorPalette[selectedHue];
                // nums gives the label for position i, so each ten-entry list is labelled 0
                // through 9.
                int[] nums = { 0, 1, 2, 3, 4, 5, 6, 7, 8, 9 };

                for (int i = 0; i < shades.Count; i++)
                {
                    colorPanel.Items.Add(CreateColorPanel(selectedHue, nums[i], FromHex(shades[i])));
                }
            }
        }
        Panel CreateColorPanel(string hue, int shade, Color color)
        {


            // The tuple holds the text colour first and the font second.
            var fontInfo =GetContrastingTextColor(color);

            // The swatch label joins hue and position, for example "Red 3".
            colorPatch colorSwatch = new colorPatch { systemFont = fontInfo.Item2, fontColor = fontInfo.Item1, backgroundColor = color, colorName = $"{hue} {shade}" };
            var containerPanel = new Panel
            {
                Content = colorSwatch
            };
            return containerPanel;
        }
        static (Color, SystemFont) GetContrastingTextColor(Color background)
        {
            // Eto colour channels run from 0 to 1, so they go straight into the sRGB formula. The
            // names l, a and b simply hold R, G and B.
            double l = background.R;
            double a = background.G;
            double b = background.B;

            // Linearises each channel with the sRGB transfer curve, so a channel value of 0.5
            // becomes about 0.214.
            l = (l <= 0.03928) ? l / 12.92 : Math.Pow((l + 0.055) / 1.055, 2.4);
            a = (a <= 0.03928) ? a / 12.92 : Math.Pow((a + 0.055) / 1.055, 2.4);
            b = (b <= 0.03928) ? b / 12.92 : Math.Pow((b + 0.055) / 1.055, 2.4);

            // Rec. 709 weights give green the largest share of the luminance.
            double luminance = 0.2126 * l + 0.7152 * a + 0.0722 * b;

            // White gives a luminance of 1, so it gets dark text in the normal label font.
            // Mid-grey at 0.5 per channel gives about 0.214, so it gets light bold text.
            return (luminance > 0.4) ? (FromHex("#343a40"), SystemFont.Label) : (FromHex("#e9ecef"), SystemFont.Bold);
        }



        /// <summary>
        /// A new dictionary is built on every call. Its key order is the order shown in the
        /// drop-down.
        /// </summary>
        Dictionary<string, List<string>> LoadOpenColorPalette()
        {
            return new Dictionary<string, List<string>>
        {
            { "Gray", new List<string> { "#f8f9fa", "#f1f3f5", "#e9ecef", "#dee2e6", "#ced4da", "#adb5bd", "#868e96", "#495057", "#343a40", "#212529" } },
            { "Red", new List<string> { "#fff5f5", "#ffe3e3", "#ffc9c9", "#ffa8a8", "#ff8787", "#ff6b6b", "#fa5252", "#f03e3e", "#e03131", "#c92a2a" } },
            { "Pink", new List<string> { "#fff0f6", "#ffdeeb", "#fcc2d7", "#faa2c1", "#f783ac", "#f06595", "#e64980", "#d6336c", "#c2255c", "#a61e4d" } },
            { "Grape", new List<string> { "#f8f0fc", "#f3d9fa", "#eebefa", "#e599f7", "#da77f2", "#cc5de8", "#be4bdb", "#ae3ec9", "#9c36b5", "#862e9c" } },
            { "Violet", new List<string> { "#f3f0ff", "#e5dbff", "#d0bfff", "#b197fc", "#9775fa", "#845ef7", "#7950f2", "#7048e8", "#6741d9", "#5f3dc4" } },
            { "Indigo", new List<string> { "#edf2ff", "#dbe4ff", "#bac8ff", "#91a7ff", "#748ffc", "#5c7cfa", "#4c6ef5", "#4263eb", "#3b5bdb", "#364fc7" } },
            { "Blue", new List<string> { "#e7f5ff", "#d0ebff", "#a5d8ff", "#74c0fc", "#4dabf7", "#339af0", "#228be6", "#1c7ed6", "#1971c2", "#1864ab" } },
            { "Cyan", new List<string> { "#e3fafc", "#c5f6fa", "#99e9f2", "#66d9e8", "#3bc9db", "#22b8cf", "#15aabf", "#1098ad", "#0c8599", "#0b7285" } },
            { "Teal", new List<string> { "#e6fcf5", "#c3fae8", "#96f2d7", "#63e6be", "#38d9a9", "#20c997", "#12b886", "#0ca678", "#099268", "#087f5b" } },
            { "Green", new List<string> { "#ebfbee", "#d3f9d8", "#b2f2bb", "#8ce99a", "#69db7c", "#51cf66", "#40c057", "#37b24d", "#2f9e44", "#2b8a3e" } },
            { "Lime", new List<string> { "#f4fce3", "#e9fac8", "#d8f5a2", "#c0eb75", "#a9e34b", "#94d82d", "#82c91e", "#74b816", "#66a80f", "#5c940d" } },
            { "Yellow", new List<string> { "#fff9db", "#fff3bf", "#ffec99", "#ffe066", "#ffd43b", "#fcc419", "#fab005", "#f59f00", "#f08c00", "#e67700" } },
            { "Orange", new List<string> { "#fff4e6", "#ffe8cc", "#ffd8a8", "#ffc078", "#ffa94d", "#ff922b", "#fd7e14", "#f76707", "#e8590c", "#d9480f" } }
        };
        }


        /// <summary>
        /// "#ff8000" gives r = 255, g = 128, b = 0, with the alpha left opaque.
        /// </summary>
        static Color FromHex(string hex)
        {
            if (hex.StartsWith("#")) hex = hex.Substring(1);
            // Three-digit and eight-digit forms are rejected here. Non-hex characters make
            // Convert.ToInt32 throw.
            if (hex.Length != 6) throw new ArgumentException("Invalid hex color format. Use #RRGGBB.");

            int r = Convert.ToInt32(hex.Substring(0, 2), 16);
            int g = Convert.ToInt32(hex.Substring(2, 2), 16);
            int b = Convert.ToInt32(hex.Substring(4, 2), 16);

            return Color.FromArgb(r, g, b);
        }


    }


    /// <summary>
    /// Fixed-size swatch that paints its own rounded background, border and label, and copies a
    /// code snippet when clicked.
    /// </summary>
    internal class colorPatch : Drawable
    {
        public Color backgroundColor { get; set; }
        public SystemFont systemFont { get; set; }  
        public string colorName { get; set; }   

        public Color fontColor { get; set; }
        /// <summary>
        /// cr is the corner radius of the filled shape, and bt is the pen width of the border
        /// stroke.
        /// </summary>
        public float cr { get; set; } = 3;
        public float bt { get; set; } = 2;

        public colorPatch()
        {
            // At the default size of 102 by 84, a column of ten swatches is 840 pixels of swatch
            // height plus spacing.
            Width = 102; //default width
            Height = 84; //default height value
            Size = new Size(Width, Height);


        }


        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var graphics = e.Graphics;
            SolidBrush backgroundBrush = new SolidBrush(backgroundColor);
            // The outer rectangle is inset 2 pixels on each side, which gives 98 by 80.
            Rectangle outerRectangle = new Rectangle(2, 2, Width - 4, Height - 4);
            // The inner fill starts at 6 and measures 91 by 73, leaving a gap between it and the
            // border stroke.
            Rectangle innerRectangle = new Rectangle(6, 6, Width - 11, Height - 11);


            GraphicsPath soft_roundRectangle = new GraphicsPath(GraphicsPath.GetRoundRect(innerRectangle, cr));
            // The border's corner radius is cr + 4 = 7, so it stays rounder than the 3-pixel fill
            // corners.
            GraphicsPath hard_roundRectangle = new GraphicsPath(GraphicsPath.GetRoundRect(outerRectangle, cr + 4));
            graphics.FillPath(backgroundBrush, soft_roundRectangle);

            // Draw the border with a visible stroke
            if (bt > 0)
            {
                // The border uses the same brush as the fill, so it appears as a halo in the
                // swatch colour.
                Pen pen = new Pen(backgroundBrush, bt);
                graphics.DrawPath(pen, hard_roundRectangle);
            }


            Font fontSystem = new Font(systemFont, 9); 
            PointF txtLoc = new PointF
            (
                (Width - 2-graphics.MeasureString(fontSystem, colorName).Width)/2, 
                (Height - 12 - fontSystem.LineHeight/2)/2 
               

            );
            graphics.DrawText(fontSystem, fontColor, txtLoc, colorName);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            

            // Builds a C# Color.Parse call from the colour's ToString output and appends the
            // swatch name as a trailing comment.
            Clipboard.Instance.Text = "Color.Parse(\"" + backgroundColor.ToString() + "\");//"+ colorName+" //";
            
        }


    }
}
