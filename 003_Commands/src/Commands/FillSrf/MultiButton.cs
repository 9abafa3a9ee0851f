/*
 * Draws a custom 190 by 28 button that runs a selection on click or double-click and clears inputs
 * through a round mark on its right. The owner supplies four callbacks: a selector run on click, a
 * deleter for the mark, a counter of current inputs and a selecting flag. Any view model property
 * change repaints it. Mouse enter, move and leave update the hover flags and _textIndex, which
 * picks the label from _text. OnPaint draws the rounded body, the centered label and then
 * DrawCheckmark. The mark is a green tick when inputs exist, a red X when hovered with inputs, a
 * plus when hovering or selecting, and a dashed ring when idle and empty.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands.FillSrf
{
    class MultiButton : Drawable
    {
        private bool _hovering = false;
        private bool _checkmarkHovering = false; // Track hover state for the checkmark
        /// <summary>
        /// When false, no mark is drawn and the label is no longer shifted left. The hit test in
        /// MouseMove and MouseUp does not read this field, so the right 26 pixels still act as the
        /// delete area.
        /// </summary>
        public bool HasCheckmark = true;
        /// <summary>
        /// Label per state, indexed by _textIndex: 0 idle, 1 hovering, 2 hovering the circle while inputs
        /// exist. At least three entries are needed once the mouse reaches the circle.
        /// </summary>
        private string[] _text;
        private int _textIndex;
        /// <summary>
        /// Number of current inputs; it decides the mark's color, whether a click on the mark
        /// deletes, and whether label 2 is used.
        /// </summary>
        private Func<int> _counter;
        private Action _deleter;
        private Func<bool> _selector;
        /// <summary>
        /// Called from OnPaint and DrawCheckmark; while it returns true the circle is blue.
        /// </summary>
        private Func<bool> _selecting;
        /// <summary>
        /// The corner radius is 6 on macOS and 3 elsewhere, and the body, border and text colors
        /// come from the current theme.
        /// </summary>
        private float _cornerRadius = HostUtils.RunningOnOSX ? 6 : 3;
        private Color _baseColor = HostUtils.RunningOnOSX ? Rhino.UI.ThemeSettings.Content.Button.EnabledHover.Background : Rhino.UI.ThemeSettings.Content.Button.Enabled.Background;
        private Color _hoverColor = Rhino.UI.ThemeSettings.Content.Button.EnabledHover.Background;
        /// <summary>
        /// On macOS the border ignores the theme: black in dark mode, dark gray otherwise.
        /// </summary>
        private Color _baseBorder = HostUtils.RunningOnOSX ? HostUtils.RunningInDarkMode ? Colors.Black : Colors.DarkGray : Rhino.UI.ThemeSettings.Content.Button.Enabled.Border;
        private Color _hoverBorder = HostUtils.RunningOnOSX ? HostUtils.RunningInDarkMode ? Colors.Black : Colors.DarkGray : Rhino.UI.ThemeSettings.Content.Button.EnabledHover.Border;
        private Color _textColor = Rhino.UI.ThemeSettings.Content.Text.Enabled;
        private Color colorRed = Color.Parse("#FFE03131");
        private Color colorGreen = Color.Parse("#FF82C91E");
        private Color colorBlue = Color.Parse("#FF74C0FC");

        public MultiButton(string[] text, FillSrfViewModel viewModel, Func<bool> selector, Action deleter, Func<int> counter, Func<bool> selecting)
        {
            _text = text;
            _selector = selector;
            _deleter = deleter;
            _counter = counter;
            _selecting = selecting;

            // Width is assigned first so the Size built on the next line reads 190.
            Width = 190;
            Size = new Size(Width, 28);

            // The callbacks are only read during painting, so repainting on any view model change
            // keeps the count and selection state current.
            viewModel.PropertyChanged += (s, e) =>
            {
                Invalidate();
            };

            // A double-click runs the selector and repaints only when the selector returns true;
            // the event is always marked handled.
            MouseDoubleClick += (_, e) =>
            {
                if(_selector())
                {
                    Invalidate();
                }
                e.Handled = true;
            };

            // Track mouse enter and leave events
            MouseEnter += (_, __) =>
            {
                _hovering = true;
                _textIndex = 1;
                Invalidate();
            };

            MouseLeave += (_, __) =>
            {
                _hovering = false;
                _checkmarkHovering = false;
                _textIndex = 0;
                Invalidate();
            };

            MouseMove += (_, e) =>
            {
                // Check if mouse is hovering over the checkmark area
                _checkmarkHovering = e.Location.X > (Width - 26);
                // Label 2 needs both the mark hovered and at least one input; otherwise the hover
                // label 1 is used.
                _textIndex = _checkmarkHovering && _counter() > 0 ? 2 : 1;
                Invalidate(); // Redraw on mouse move to update hover effect
            };

            CanFocus = true;

            // Handle checkmark click
            MouseUp += (_, __) =>
            {
                // A release over the mark with at least one input calls the deleter; any other
                // release runs the selector and resets the label only when the selector returns
                // true.
                if (_checkmarkHovering && _counter() > 0)
                {
                    _deleter();
                    Invalidate();
                    _textIndex = 0;
                }
                else if (_selector())
                {
                    _textIndex = 0;
                    Invalidate();
                }
            };
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            Graphics graphics = e.Graphics;
            // The return value is not used here; DrawCheckmark calls _selecting again for its own
            // state.
            _selecting();

            Color innerfillcolor = _hovering ? _hoverColor : _baseColor;

            // The outline is inset by one pixel on each side so the border stroke stays inside the
            // control.
            GraphicsPath gp = new GraphicsPath(GraphicsPath.GetRoundRect(new RectangleF(1, 1, Width - 2, Height - 2), _cornerRadius));
            Pen pn = new Pen(color: _hovering ? _hoverBorder : _baseBorder, HostUtils.RunningOnOSX ? 0.5f : 1f);
            graphics.FillPath(new SolidBrush(innerfillcolor), gp);
            graphics.DrawPath(pn, gp);

            // Calculate the size of the text
            var sz = graphics.MeasureString(new Font(SystemFont.Default, HostUtils.RunningOnOSX ? 13 : 10), _text[_textIndex]);

            // Draw the text centered within the button, excluding the checkmark 
            var checkmarkAreaWidth = HasCheckmark ? 10 : 0; // Width of checkmark + some padding
            // The label is centered across the full width, then moved 10 pixels left when the mark
            // is shown. Example: width 190 and text 60 wide give (190-60)/2-10 = 55.
            var textX = (Width - sz.Width) / 2 - checkmarkAreaWidth;

            var fontHight = new Font(SystemFont.Default, HostUtils.RunningOnOSX ? 13 : 10, FontDecoration.None).LineHeight;
            // The label is centered vertically by line height and raised 2 more pixels outside
            // macOS. Example: height 28 and line height 14 give 7 on macOS and 5 elsewhere.
            var textY = HostUtils.RunningOnOSX ? (Height - fontHight) / 2f : (Height - fontHight) / 2f -2;

            graphics.DrawText(new Font(SystemFont.Default, HostUtils.RunningOnOSX ? 13 : 10, FontDecoration.None), _textColor, new PointF(textX, textY), _text[_textIndex]);

            // Draw the checkmark on the far right
            if (HasCheckmark)
            {
                DrawCheckmark(graphics);
            }
        }

        private void DrawCheckmark(Graphics graphics)
        {
            var checkmarkSize = 18; // Size of the checkmark circle
            var padding = 8;       // Padding from the right edge
            // With width 190 and height 28, the circle's corner sits at (164, 5) and it is 18
            // across.
            var checkmarkX = Width - checkmarkSize - padding; // X position for the checkmark
            var checkmarkY = (Height - checkmarkSize) / 2f;  // Y position for the checkmark (centered vertically)

            // Hide the checkmark circle if the mouse is hovering over it
            var circleColor = new Color();
            var counter = _counter();
            var selecting = _selecting();
            // Fill precedence: selecting always wins with blue. Otherwise, with inputs the circle
            // is clear while the mark is hovered, blue while the button is hovered and green when
            // idle. Without inputs it is blue on hover and clear when idle.
            if (counter > 0)
            {
                circleColor = _checkmarkHovering ? Colors.Transparent : _hovering ? colorBlue : colorGreen;
            }
            else
            {
                circleColor = _hovering ? colorBlue : Colors.Transparent;
            }
            if (selecting)
            {
                circleColor = colorBlue;
            }

            graphics.FillEllipse(color: circleColor, new RectangleF(checkmarkX, checkmarkY, checkmarkSize, checkmarkSize));

            // Draw dash outline for empty checkmark
            Pen dashedPen = new Pen(Colors.Gray, 1)
            {
                DashStyle = DashStyles.Dash
            };

            // The dashed ring appears only in the idle, empty, non-selecting state, and is drawn
            // one pixel smaller than the filled circle.
            if (counter == 0 && !_hovering && !selecting)
            {
                graphics.DrawEllipse(dashedPen, new RectangleF(checkmarkX, checkmarkY, checkmarkSize - 1, checkmarkSize - 1));
            }

            // Draw the checkmark inside the colored circle
            Pen pen = new Pen(Colors.White, 3);
            pen.LineCap = PenLineCap.Round;

            // This branch is checked first, so hovering the mark with inputs while selecting shows
            // a red X on a blue circle rather than a plus.
            if (_checkmarkHovering && counter > 0)
            {
                pen = new Pen(colorRed, 3);
                pen.LineCap = PenLineCap.Round;
                graphics.DrawLine(
                    pen,
                    checkmarkX + 5,
                    checkmarkY + 5,
                    checkmarkX + checkmarkSize - 6,
                    checkmarkY + checkmarkSize - 6);

                graphics.DrawLine(
                    pen,
                    checkmarkX + checkmarkSize - 6,
                    checkmarkY + 5,
                    checkmarkX + 5,
                    checkmarkY + checkmarkSize - 6);
            }

            else if(counter > 0 && !_hovering && !selecting)
            {
                // Draw the checkmark path for saved constraints
                GraphicsPath gpath = new GraphicsPath();
                // The two connected segments form the tick, from (5,9) to (8,12) to (12,6)
                // relative to the circle's corner, with checkmarkSize - 6 = 12.
                gpath.AddLine(
                    checkmarkX + 5,
                    checkmarkY + 9,
                    checkmarkX + 8,
                    checkmarkY + 12);

                gpath.AddLine(
                    checkmarkX + 8,
                    checkmarkY + 12,
                    checkmarkX + checkmarkSize - 6,
                    checkmarkY + 6);

                graphics.DrawPath(pen, gpath);
            }

            else if(_hovering || selecting)
            {
                // Draw checkmark cross
                graphics.DrawLine(
                    pen,
                    checkmarkX + 4,
                    checkmarkY + (checkmarkSize / 2) - .5f,
                    checkmarkX + (checkmarkSize / 2f) + 4,
                    checkmarkY + (checkmarkSize / 2) - .5f);

                // The integer division 18/2 gives 9, so both bars sit at offset 8.5 and run from 4
                // to 13, crossing at (8.5, 8.5) inside the 18-pixel circle.
                graphics.DrawLine(
                    pen,
                    checkmarkX + (checkmarkSize / 2) - .5f,
                    checkmarkY + 4,
                    checkmarkX + (checkmarkSize / 2) - .5f,
                    checkmarkY + (checkmarkSize / 2f) + 4);
            }
        }
    }
}
