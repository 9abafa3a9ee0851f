/*
 * Makes an Eto label act as a link. It shows a pointer cursor, gains an underline and HoverColor
 * while hovered, and raises Click on mouse-up only after a mouse-down on this label.
 */
namespace ValidationClient.Views
{
  using Eto.Drawing;
  using System;

  internal class WrappingLinkLabel : Eto.Forms.Label
  {
    public EventHandler<EventArgs> Click { get; set; }

    private object mouseDownObject;
    /// <summary>
    /// Both colors default to the same value, so hovering only adds the underline unless HoverColor
    /// is changed.
    /// </summary>
    public Color HoverColor { get; set; } = Color.FromArgb(31, 129, 249, 255);
    public Color BaseColor { get; set; } = Color.FromArgb(31, 129, 249, 255);

    public WrappingLinkLabel()
    {
      TextColor = BaseColor;
      Font = new Font(Font.Typeface, Font.Size, FontDecoration.None);

      MouseDown += (sender, args) =>
      {
        mouseDownObject = sender;
      };

      MouseUp += (sender, args) =>
      {
        if (mouseDownObject == null)
        {
          return;
        }
        Click?.Invoke(sender, args);
        // Cleared after firing, so each press yields at most one Click.
        mouseDownObject = null;
      };

      MouseEnter += (sender, args) =>
      {
        Font = new Font(Font.Typeface, Font.Size, FontDecoration.Underline);
        TextColor = HoverColor;
      };

      MouseLeave += (sender, args) =>
      {
        Font = new Font(Font.Typeface, Font.Size, FontDecoration.None);
        TextColor = BaseColor;
      };

      Cursor = Eto.Forms.Cursors.Pointer;
    }
  }
}
