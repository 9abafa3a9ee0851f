/*
 * Panel that paints through an off-screen buffer and redraws fully on resize, reducing flicker.
 */
using System.Windows.Forms;

namespace TheSwarm
{
  class DBPanel : Panel
  {
    public DBPanel()
    {
      SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
      SetStyle(ControlStyles.ResizeRedraw, true);
      // Background erasing is folded into the buffered paint instead of drawn separately.
      SetStyle(ControlStyles.AllPaintingInWmPaint, true);
    }
  }
}
