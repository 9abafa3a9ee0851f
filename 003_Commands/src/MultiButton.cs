/*
 * Draws a custom button for Eto on a Drawable: a rounded box with a centred label and, by default,
 * a circular badge on the right. The owner supplies three delegates: a counter for how many items
 * belong to the button, a deleter that clears them, and a selector run on a normal click. Mouse
 * events track hovering over the whole button and over the badge zone, and trigger repaints. The
 * button also repaints on any property change of the view model. The badge shows, from the count
 * and the hover state, an add, a done or a delete mark.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Runtime;

internal class MultiButton : Drawable
{
    private string _text;
    private Func<int> _counter;
    private Action _deleter;
    private Func<bool> _selector;

    public bool HasCheckmark = true;
    bool _hovering = false;
    bool _checkmarkHovering = false;

    /// <summary>
    /// Rounding, fill and border colours depend on the platform and the dark theme, and are fixed
    /// when the button is created.
    /// </summary>
    private float _cornerRadius = HostUtils.RunningOnOSX ? 6 : 3;
    private Eto.Drawing.Color _baseColor = HostUtils.RunningOnOSX ? Rhino.UI.ThemeSettings.Content.Button.EnabledHover.Background : Rhino.UI.ThemeSettings.Content.Button.Enabled.Background;
    private Eto.Drawing.Color _hoverColor = Rhino.UI.ThemeSettings.Content.Button.EnabledHover.Background;
    private Eto.Drawing.Color _baseBorder = HostUtils.RunningOnOSX ? (HostUtils.RunningInDarkMode ? Eto.Drawing.Colors.Black : Eto.Drawing.Colors.DarkGray) : Rhino.UI.ThemeSettings.Content.Button.Enabled.Border;
    private Eto.Drawing.Color _hoverBorder = HostUtils.RunningOnOSX ? (HostUtils.RunningInDarkMode ? Eto.Drawing.Colors.Black : Eto.Drawing.Colors.DarkGray) : Rhino.UI.ThemeSettings.Content.Button.EnabledHover.Border;
    private Eto.Drawing.Color _textColor = Rhino.UI.ThemeSettings.Content.Text.Enabled;

    private Eto.Drawing.Color colorRed = Eto.Drawing.Color.Parse("#FFE03131");
    private Eto.Drawing.Color colorGreen = Eto.Drawing.Color.Parse("#FF82C91E");
    private Eto.Drawing.Color colorBlue = Eto.Drawing.Color.Parse("#FF74C0FC");

    /// <summary>
    /// Initialize a new instance of a button control
    /// </summary>
    public MultiButton(string text, FillSrfViewModel viewModel, Func<bool> selector, Action deleter, Func<int> counter)
    {
        _text = text;
        _selector = selector;
        _deleter = deleter;
        _counter = counter;
        // The width starts at 200 and SetSize fixes the height at 28.
        Width = 200;
        SetSize();

        viewModel.PropertyChanged += (s, e) => Invalidate();

        MouseEnter += (_, _) => { _hovering = true; Invalidate(); };
        MouseLeave += (_, _) => { _hovering = false; _checkmarkHovering = false; Invalidate(); };
        // The badge zone is the rightmost 26 pixels. At width 200 that is X above 174, which
        // matches the badge DrawCheckmark places at 174 to 192.
        MouseMove += (_, e) => { _checkmarkHovering = e.Location.X > Width - 26; Invalidate(); };
        MouseUp += (_, _) =>
        {
            // A click on the badge clears the items only when there are some. Any other click,
            // including one on an empty badge, runs the selector, and the button repaints only if
            // the selector returns true.
            if (_checkmarkHovering && _counter() > 0)
            {
                _deleter();
                Invalidate();
            }
            else
            {
                if (_selector()) { Invalidate(); }
            }
        };
    }

    private void SetSize()
    {
        Size = new Size(Width, 28);
    }

    /// <summary>
    /// Provides a method to render the control
    /// </summary>
    protected override void OnPaint(PaintEventArgs e)
    {
        base.OnPaint(e);

        Graphics g = e.Graphics;

        Color fill = _hovering ? _hoverColor : _baseColor;
        // The box is inset by one pixel on each side so the border stroke isn't clipped at the
        // control's edge.
        var rect = new RectangleF(1, 1, Width - 2, Height - 2);
        var path = new GraphicsPath(GraphicsPath.GetRoundRect(rect, _cornerRadius));
        Pen border = new Pen(_hovering ? _hoverBorder : _baseBorder, HostUtils.RunningOnOSX ? 0.5f : 1f);

        g.FillPath(new SolidBrush(fill), path);
        g.DrawPath(border, path);

        int checkX = HasCheckmark ? 10 : 0;
        var fnt = new Font(SystemFont.Default, HostUtils.RunningOnOSX ? 13 : 10);
        // The label is centred and then shifted 10 pixels left to make room for the badge. For
        // example, width 200 and text 60 wide give (200 - 60) / 2 - 10 = 60.
        float x = (Width - g.MeasureString(fnt, _text).Width) / 2 - checkX;
        // Off macOS the label is raised 2 more pixels.
        float y = HostUtils.RunningOnOSX ? ((Height - fnt.LineHeight) / 2) : ((Height - fnt.LineHeight) / 2) - 2;
        g.DrawText(fnt, _textColor, new PointF(x, y), _text);
        if (HasCheckmark) DrawCheckmark(g);
    }

    private void DrawCheckmark(Graphics graphics)
    {
        int size = 18;
        // An 18-pixel circle 8 pixels from the right edge and centred vertically. A height of 28
        // puts it at y = 5.
        float x = Width - size - 8;
        float y = (Height - size) / 2f;

        Color color = new();
        var count = _counter();

        // With items the badge is green, turns blue when the button is hovered, and is clear while
        // the badge itself is hovered so the red X stands alone. With no items it is blue on hover
        // and otherwise clear.
        if (count > 0)
            color = _checkmarkHovering ? Colors.Transparent : (_hovering ? colorBlue : colorGreen);
        else
            color = _hovering ? colorBlue : Colors.Transparent;

        graphics.FillEllipse(color, new RectangleF(x, y, size, size));

        Pen dashedPen = new Pen(Colors.Gray, 1) { DashStyle = DashStyles.Dash };
        // An empty, unhovered badge shows only a dashed grey outline.
        if (count == 0 && !_hovering) graphics.DrawEllipse(dashedPen, new RectangleF(x, y, size - 1, size - 1));

        Pen white = new Pen(Colors.White, 3);
        white.LineCap = PenLineCap.Round;
        // The glyphs: a red X to delete when the badge is hovered and has items, a white check
        // when it has items and nothing is hovered, and a white plus on any other hover.
        if (_checkmarkHovering && count > 0)
        {
            white = new Pen(colorRed, 3);
            white.LineCap = PenLineCap.Round;
            graphics.DrawLine(white, x + 5, y + 5, x + 12, y + 12);
            graphics.DrawLine(white, x + 12, y + 5, x + 5, y + 12);
        }
        else if (count > 0 && !_hovering)
        {
            GraphicsPath checkmark = new GraphicsPath();
            checkmark.AddLine(x + 5, y + 9f, x + 8f, y + 12);
            checkmark.AddLine(x + 8f, y + 12f, x + 12f, y + 6f);
            graphics.DrawPath(white, checkmark);
        }
        else if (_hovering)
        {
            graphics.DrawLine(white, x + 4, y + 8.5f, x + 13, y + 8.5f);
            graphics.DrawLine(white, x + 8.5f, y + 4, x + 8.5f, y + 13);
        }
    }
}
