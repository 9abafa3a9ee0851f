// Stand-in for the host's theme helpers: a control applies its colours now and again when the theme changes.
using System;

namespace Rhino.UI.Theme
{
  public static class ThemeExtensions
  {
    public static void ApplyTheme(this Eto.Forms.Control control, Action apply)
    {
      if (control == null || apply == null) return;
      apply();
      EventHandler handler = (s, e) => { if (!control.IsDisposed) apply(); };
      ThemeSettings.ThemeChanged += handler;
      control.UnLoad += (s, e) => ThemeSettings.ThemeChanged -= handler;
    }
  }
}
