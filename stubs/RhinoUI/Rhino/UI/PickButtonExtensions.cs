// Stand-in for the host's "pick in the viewport from a dialog" helper: with no window to hide,
// the pick runs straight away.
using System;

namespace Rhino.UI
{
  public static class PickButtonExtensions
  {
    public static void PushPickButton(this Eto.Forms.Control control, EventHandler<EventArgs> pickHandler)
    {
      pickHandler?.Invoke(control, EventArgs.Empty);
    }
  }
}
