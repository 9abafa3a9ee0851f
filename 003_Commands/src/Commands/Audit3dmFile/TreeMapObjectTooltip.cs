using Eto.Drawing;
using Eto.Forms;
using System;

namespace Commands.Commands.Audit3dmFile
{
  /// <summary>
  /// A borderless pop window that:
  /// - Auto-sizes to its content
  /// - Opens at a given screen point and is not activated when shown
  /// - Draws a thin border so it reads as a floating tooltip/popup
  /// </summary>
  internal partial class TreeMapObjectTooltip : Form
  {
    /// <summary>
    /// The popup offset from the anchor point, in pixels, along x and y.
    /// </summary>
    static readonly Size CursorOffset = new Size(16, 20);
    static readonly Color BorderColor = OpenColor.Gray6;

    PointF m_anchor;

    /// <summary>
    /// Builds a non-activating, topmost, borderless, auto-sized window that wraps the given
    /// content.
    /// </summary>
    public TreeMapObjectTooltip(Control content)
    {
      ShowInTaskbar = false;
      WindowStyle = WindowStyle.None;
      // Not activating on show leaves focus with the window under the cursor.
      ShowActivated = false;
      Topmost = true;
      Resizable = false;
      Maximizable = false;
      Minimizable = false;
      AutoSize = true;

      // No outer padding, so the border panel below sits flush with the window edge.
      Padding = 0;

      // Outer panel draws the 1-px border using a 1-px padding gap outside an inner panel.
      Content = new Panel
      {
        Padding = 1,
        BackgroundColor = BorderColor,
        Content = new Panel
        {
          Padding = new Padding(8, 6),
          BackgroundColor = SystemColors.ControlBackground,
          Content = content
        }
      };
    }

    /// <summary>
    /// Show the popup anchored at <paramref name="anchorScreen"/>. The location is first
    /// computed from the content's preferred size; OnShown then re-anchors it using the
    /// actual measured size of the window.
    /// </summary>
    public void ShowAt(PointF anchorScreen, Window owner)
    {
      // A null owner leaves any previously set owner in place.
      if (owner != null)
        Owner = owner;

      // The anchor is stored so that OnShown can position the window again.
      m_anchor = anchorScreen;
      // This is a first estimate from the preferred size, taken before the window has a measured
      // size.
      Location = ComputeLocation(anchorScreen, Content.GetPreferredSize());
      Show();
    }

    protected override void OnShown(EventArgs e)
    {
      // Call the base first so that Shown handlers run before the window moves.
      base.OnShown(e);

      // AutoSize has just realised a real size; re-anchor against that.
      if (Width > 0 && Height > 0)
        Location = ComputeLocation(m_anchor, new SizeF(Width, Height));
    }
  }
}
