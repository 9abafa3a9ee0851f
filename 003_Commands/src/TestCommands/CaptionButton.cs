/*
 * Draws a text glyph centred in a fixed-size area and acts as a button, raising Click when the
 * primary mouse button is released while the control is enabled. Mouse enter and leave events set
 * the hover flag through SetHovered, which repaints only on a real change. OnPaint then uses that
 * flag to choose a highlight fill and glyph colour.
 */
using System;

using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Theme;

namespace Commands.TestCommands
{
  class CaptionButton : Drawable
  {
    /// <summary>
    /// True while the pointer is over the control; change it through SetHovered so a repaint
    /// follows.
    /// </summary>
    bool hovered = false;

    public event EventHandler<EventArgs> Click;

    public CaptionButton(string glyph, string toolTip, Size size)
    {
      Glyph = glyph;
      ToolTip = toolTip;
      Size = size;

      HoverColor = SystemColors.Highlight;
      HoverTextColor = SystemColors.HighlightText;

      this.MouseEnter += (sender, e) =>
      {
        SetHovered(true);
      };
      this.MouseLeave += (sender, e) =>
      {
        SetHovered(false);
      };
      this.MouseDown += (sender, e) =>
      {
        // Marks the press as handled so no further default processing runs for it.
        e.Handled = true;
      };
      this.MouseDoubleClick += (sender, e) =>
      {
        e.Handled = true;
      };
      this.MouseUp += (sender, e) =>
      {
        e.Handled = true;
        // Click comes on release, not on press, and only for the primary button; other buttons are
        // consumed silently.
        if (this.Enabled && (e.Buttons == MouseButtons.Primary))
        {
          Click?.Invoke(this, EventArgs.Empty);
        }
      };
    }

    public string Glyph { get; set; }

    public Color HoverColor { get; set; }

    public Color HoverTextColor { get; set; }

    void SetHovered(bool value)
    {
      if (hovered == value)
        return;

      hovered = value;
      Invalidate();
    }

    protected override void OnPaint(PaintEventArgs args)
    {
      base.OnPaint(args);

      var graphics = args.Graphics;

      // A disabled button under the pointer gets no fill and uses the theme's disabled text
      // colour.
      bool hover = (hovered && Enabled);

      if (hover)
      {
        graphics.FillRectangle(HoverColor, new RectangleF(0.0f, 0.0f, Width, Height));
      }

      Color glyph_color;
      if (hover)
      {
        glyph_color = HoverTextColor;
      }
      else
      {
        glyph_color = Enabled ? ThemeSettings.Content.Text.Enabled : ThemeSettings.Content.Text.Disabled;
      }

      var glyph_font = SystemFonts.Default();
      var glyph_size = graphics.MeasureString(glyph_font, Glyph);

      // Example: Width 24 and a glyph 10 wide gives x = (24 - 10) / 2 = 7.
      var glyph_pos = new PointF((Width - glyph_size.Width) / 2.0f, (Height - glyph_size.Height) / 2.0f);

      graphics.DrawText(glyph_font, glyph_color, glyph_pos, Glyph);
    }
  }

}
