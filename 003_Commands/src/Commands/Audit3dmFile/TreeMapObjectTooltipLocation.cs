using Eto.Drawing;
using Eto.Forms;

namespace Commands.Commands.Audit3dmFile
{
  internal partial class TreeMapObjectTooltip
  {
    /// <summary>
    /// The window's place for a popup of the given size anchored at the screen point: below and to
    /// the right of the anchor by the cursor offset, moved to the other side of the anchor where
    /// it would run past the working area of the anchor's screen.
    /// </summary>
    static Point ComputeLocation(PointF anchor, SizeF size)
    {
      var x = anchor.X + CursorOffset.Width;
      var y = anchor.Y + CursorOffset.Height;
      var area = Screen.FromPoint(anchor)?.WorkingArea ?? RectangleF.Empty;
      if (area.Width > 0 && area.Height > 0)
      {
        if (x + size.Width > area.Right)
          x = anchor.X - CursorOffset.Width - size.Width;
        if (y + size.Height > area.Bottom)
          y = anchor.Y - CursorOffset.Height - size.Height;
        if (x < area.Left)
          x = area.Left;
        if (y < area.Top)
          y = area.Top;
      }
      return new Point((int)x, (int)y);
    }
  }
}
