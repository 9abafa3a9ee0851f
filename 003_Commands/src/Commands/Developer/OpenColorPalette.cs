/*
 * Provides a hidden Rhino command that opens a floating window for browsing a fixed palette of 13
 * hues with ten hex shades each. RunCommand builds OpenColorPaletteApp, whose dropdown lists the
 * hue names. Choosing a hue makes UpdateTheme rebuild a column of colorPatch tiles, one per shade.
 * Each tile picks dark or light label text from its background luminance and draws a rounded
 * swatch named by hue and shade index. Clicking a tile puts a Color.Parse snippet for its color on
 * the clipboard.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using System;
using System.Collections.Generic;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class OpenColorPalette : Rhino.Commands.Command
    {
        /// <summary>
        /// Set by the constructor to the most recently created instance of this command.
        /// </summary>
        public static OpenColorPalette Instance { get; private set; }
        public OpenColorPalette()
        {
            Instance = this;
        }

        public override string EnglishName => "OpenColorPalette";
        protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // Index 6 selects the seventh hue key, which is Blue in the order LoadOpenColorPalette
            // lists them.
            var dialog = new OpenColorPaletteApp(6);        // default is 6 blue
            // The form is non-modal, so RunCommand returns Success while the window stays open.
            dialog.Show();
            dialog.Owner = RhinoEtoApp.MainWindow;
            return Result.Success;
        }


        internal class OpenColorPaletteApp : FloatingForm
        {
            StackLayout colorPanel;
            DropDown hueSelector;
            /// <summary>
            /// Maps each hue name to its list of "#RRGGBB" strings. It feeds both the dropdown keys
            /// and UpdateTheme.
            /// </summary>
            Dictionary<string, List<string>> openColorPalette;

            /// <summary>
            /// HueIndex is a position in the dropdown's key list and must fall within the 13 hues.
            /// </summary>
            public OpenColorPaletteApp(int HueIndex)
            {
                int defaultWidth = 100;

                Title = "Open Color Palette";
                AutoSize = true;
                ShowInTaskbar = false;
                this.UseRhinoStyle();

                openColorPalette = LoadOpenColorPalette();


                hueSelector = new DropDown
                {
                    DataStore = openColorPalette.Keys,
                    Width = defaultWidth,
                };
                // SelectedKey is the hue string itself, which UpdateTheme looks up in
                // openColorPalette.
                hueSelector.SelectedIndexChanged += (sender, e) => UpdateTheme(hueSelector.SelectedKey);

                colorPanel = new StackLayout
                {
                    Spacing = 4,
                };



                Content = new StackLayout
                {
                    Padding = 8,
                    Spacing = 8,
                    Items =
                {
                    new Label { Text = "Select Hue:", },
                    new Panel{
                    Padding = 1,
                    Content = hueSelector
                    },
                    colorPanel,
                }
                };

                // Setting SelectedIndex may raise SelectedIndexChanged, so UpdateTheme can run
                // twice during construction. Because it clears the panel first, the result is
                // still a single column.
                hueSelector.SelectedIndex = HueIndex;
                this.UpdateTheme(hueSelector.SelectedKey);
            }

            private void UpdateTheme(string selectedHue)
            {
                // Clearing first keeps repeated calls from stacking tiles. A key that is not in
                // the palette leaves the panel empty.
                colorPanel.Items.Clear();

                if (openColorPalette.ContainsKey(selectedHue))
                {
                    var colorHexList = openColorPalette[selectedHue];
                    // Shade numbers 0–9 label the tiles by position, so a hue list can hold at
                    // most ten entries.
                    int[] shades = { 0, 1, 2, 3, 4, 5, 6, 7, 8, 9 };

                    for (int i = 0; i < colorHexList.Count; i++)
                    {
                        colorPanel.Items.Add(CreateColorPanel(selectedHue, shades[i], FromHex(colorHexList[i])));
                    }
                }
            }

            private Panel CreateColorPanel(string hue, int shade, Color color)
            {
                // Returns the label color plus a SystemFont: plain Label text on light swatches
                // and Bold text on dark ones.
                var FontColors = GetContrastingTextColor(color);    // system font Enum

                var c = new colorPatch
                {
                    systemFont = FontColors.SysFontEnum,
                    fontColor = FontColors.textColor,
                    backgroundColor = color,
                    colorName = hue + " " + shade,
                };

                return new Panel
                {
                    Content = c,
                };
            }

            private static (Color textColor, SystemFont SysFontEnum)
                GetContrastingTextColor(Color background)
            {       // calculates Luminance
                // Eto channels are 0–1 floats. Each is linearized from sRGB, using a straight
                // division below 0.03928 and the 2.4 power curve above it. The results are then
                // weighted 0.2126, 0.7152 and 0.0722. White gives r=g=b=1 and luminance 1, which
                // is above 0.4, so it gets dark Label text. Black gives 0, so it gets light Bold
                // text.
                double r = background.R;
                double g = background.G;
                double b = background.B;

                r = r <= 0.03928 ? r / 12.92 : Math.Pow((r + 0.055) / 1.055, 2.4);
                g = g <= 0.03928 ? g / 12.92 : Math.Pow((g + 0.055) / 1.055, 2.4);
                b = b <= 0.03928 ? b / 12.92 : Math.Pow((b + 0.055) / 1.055, 2.4);
                double luminance = 0.2126 * r + 0.7152 * g + 0.0722 * b;

                return luminance > 0.4
                    ? (FromHex("#343a40"), SystemFont.Label)      // dull-black
                    : (FromHex("#e9ecef"), SystemFont.Bold);    // dull-white
            }

            private Dictionary<string, List<string>> LoadOpenColorPalette()
            {
                // Load Open Color palette
                return new Dictionary<string, List<string>>
            {
                { "Gray",   new List<string>{ "#f8f9fa", "#f1f3f5", "#e9ecef", "#dee2e6", "#ced4da", "#adb5bd", "#868e96", "#495057", "#343a40", "#212529" } },
                { "Red",    new List<string>{ "#fff5f5", "#ffe3e3", "#ffc9c9", "#ffa8a8", "#ff8787", "#ff6b6b", "#fa5252", "#f03e3e", "#e03131", "#c92a2a" } },
                { "Pink",   new List<string>{ "#fff0f6", "#ffdeeb", "#fcc2d7", "#faa2c1", "#f783ac", "#f06595", "#e64980", "#d6336c", "#c2255c", "#a61e4d" } },
                { "Grape",  new List<string>{ "#f8f0fc", "#f3d9fa", "#eebefa", "#e599f7", "#da77f2", "#cc5de8", "#be4bdb", "#ae3ec9", "#9c36b5", "#862e9c" } },
                { "Violet", new List<string>{ "#f3f0ff", "#e5dbff", "#d0bfff", "#b197fc", "#9775fa", "#845ef7", "#7950f2", "#7048e8", "#6741d9", "#5f3dc4" } },
                { "Indigo", new List<string>{ "#edf2ff", "#dbe4ff", "#bac8ff", "#91a7ff", "#748ffc", "#5c7cfa", "#4c6ef5", "#4263eb", "#3b5bdb", "#364fc7" } },
                { "Blue",   new List<string>{ "#e7f5ff", "#d0ebff", "#a5d8ff", "#74c0fc", "#4dabf7", "#339af0", "#228be6", "#1c7ed6", "#1971c2", "#1864ab" } },
                { "Cyan",   new List<string>{ "#e3fafc", "#c5f6fa", "#99e9f2", "#66d9e8", "#3bc9db", "#22b8cf", "#15aabf", "#1098ad", "#0c8599", "#0b7285" } },
                { "Teal",   new List<string>{ "#e6fcf5", "#c3fae8", "#96f2d7", "#63e6be", "#38d9a9", "#20c997", "#12b886", "#0ca678", "#099268", "#087f5b" } },
                { "Green",  new List<string>{ "#ebfbee", "#d3f9d8", "#b2f2bb", "#8ce99a", "#69db7c", "#51cf66", "#40c057", "#37b24d", "#2f9e44", "#2b8a3e" } },
                { "Lime",   new List<string>{ "#f4fce3", "#e9fac8", "#d8f5a2", "#c0eb75", "#a9e34b", "#94d82d", "#82c91e", "#74b816", "#66a80f", "#5c940d" } },
                { "Yellow", new List<string>{ "#fff9db", "#fff3bf", "#ffec99", "#ffe066", "#ffd43b", "#fcc419", "#fab005", "#f59f00", "#f08c00", "#e67700" } },
                { "Orange", new List<string>{ "#fff4e6", "#ffe8cc", "#ffd8a8", "#ffc078", "#ffa94d", "#ff922b", "#fd7e14", "#f76707", "#e8590c", "#d9480f" } },
            };
            }


            /// <summary>
            /// Accepts "#RRGGBB" or "RRGGBB". Any other length throws ArgumentException, and
            /// non-hex digits make Convert.ToInt32 throw FormatException. Example: "#ff8000" is
            /// stripped to "ff8000" and parses to 255, 128 and 0.
            /// </summary>
            private static Color FromHex(string hex)
            {       // Helper function to convert hex string to Color
                if (hex.StartsWith("#"))
                    hex = hex.Substring(1);

                if (hex.Length != 6)
                    throw new ArgumentException("Invalid hex color format. Use #RRGGBB.");

                int r = Convert.ToInt32(hex.Substring(0, 2), 16);
                int g = Convert.ToInt32(hex.Substring(2, 2), 16);
                int b = Convert.ToInt32(hex.Substring(4, 2), 16);

                // Alpha is left at its default, fully opaque.
                return Color.FromArgb(r, g, b);
            }

            void OnHueChanged(object sender, EventArgs e)
            {
                this.UpdateTheme(hueSelector.SelectedKey);
            }
        }




        /// <summary>
        /// A fixed 102 by 84 tile that paints a rounded swatch in backgroundColor with colorName
        /// centered on it. Its properties are read on each paint, so set them before it is shown.
        /// </summary>
        internal class colorPatch : Drawable
        {
            public Color backgroundColor { get; set; }   // patch color
            public SystemFont systemFont { get; set; }   // font for the label
            public string colorName { get; set; }       // color name to draw
            public Color fontColor { get; set; }        // font color to draw              
            public float cr { get; set; } = 3;         // corner radius
            public float bt { get; set; } = 2;         // border thickness

            public colorPatch()
            {
                this.Width = 102;
                this.Height = 84;
                this.Size = new Size(this.Width, this.Height);
            }
            protected override void OnPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                var g = e.Graphics;



                var backgroundBrush = new SolidBrush(backgroundColor);
                // Outer rectangle inset 2 on each side: for 102×84 it spans (2,2) to (100,82).
                var dim = new Rectangle(2, 2, this.Width - 4, this.Height - 4); // draw square

                // background rect & border rect
                var patch = new GraphicsPath(GraphicsPath.GetRoundRect(new Rectangle(6, 6, this.Width - 11, this.Height - 11), cr));
                // The border path follows the outer rectangle with a radius 4 larger than the
                // fill's. It is stroked with the same brush, so it reads as a same-colored outline
                // separated by a small gap from the filled inner swatch at (6,6,91,73).
                var selectedBorder = new GraphicsPath(GraphicsPath.GetRoundRect(dim, cr + 4));
                g.FillPath(backgroundBrush, patch);
                // A zero or negative bt skips the outline.
                if (bt > 0)
                {
                    var border = new Pen(backgroundBrush, bt);
                    g.DrawPath(border, selectedBorder);
                }

                var fontMain = new Font(systemFont, 9);
                // Centers the text horizontally: a 40-wide string gives x = (102 - 2 - 40) / 2 =
                // 30. The vertical term subtracts 12 and half the line height before halving,
                // which shifts the text slightly above the swatch's middle.
                var pos = new PointF((Width - (2) - g.MeasureString(fontMain, colorName).Width) / 2,
                    (Height - 12 - fontMain.LineHeight / 2) / 2);    // center on patch

                g.DrawText(fontMain, fontColor, pos, colorName);
            }
            protected override void OnMouseDown(MouseEventArgs e)
            {
                // Puts a one-line C# Color.Parse call on the clipboard, using the color's string
                // form followed by a comment holding the hue and shade name.
                Clipboard.Instance.Text = "Color.Parse(\"" + backgroundColor.ToString() + "\");//"+ colorName + " //";
            }
        }
    }
}
