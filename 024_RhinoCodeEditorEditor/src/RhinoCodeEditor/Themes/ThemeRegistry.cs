using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Appearance = Rhino.Runtime.Code.Display.Appearance;

namespace RhinoCodeEditor.Themes;

/// <summary>
/// The editor's looks and the one in use. Setting the active theme restyles every open editor.
/// </summary>
public static class ThemeRegistry
{
  static readonly List<Theme> s_themes = new List<Theme>
  {
    new Theme("light", Appearance.Light, Ed.Eto.BuiltInTheme.VisualStudioLight,
      Colors.White, Color.FromArgb(0xF3, 0xF3, 0xF3), Colors.Black, Colors.Gray, Color.FromArgb(0xE5, 0x14, 0x00)),
    new Theme("dark", Appearance.Dark, Ed.Eto.BuiltInTheme.VisualStudioDark,
      Color.FromArgb(0x1E, 0x1E, 0x1E), Color.FromArgb(0x25, 0x25, 0x26), Color.FromArgb(0xD4, 0xD4, 0xD4), Colors.Gray, Color.FromArgb(0xF4, 0x87, 0x71)),
    new Theme("highContrast", Appearance.Dark, Ed.Eto.BuiltInTheme.HighContrastBlack,
      Colors.Black, Colors.Black, Colors.White, Colors.Yellow, Colors.Red),
  };

  static Theme s_active = s_themes[0];

  public static IEnumerable<Theme> Themes => s_themes;

  public static event EventHandler ActiveThemeChanged;

  public static Theme ActiveTheme
  {
    get => s_active;
    set
    {
      if (value is null || ReferenceEquals(value, s_active))
        return;
      if (!s_themes.Contains(value))
        s_themes.Add(value);
      s_active = value;
      ActiveThemeChanged?.Invoke(null, EventArgs.Empty);
    }
  }

  /// <summary>
  /// The looks of the storage pickers (file dialogs) the editor opens: those of the active theme.
  /// </summary>
  public static Rhino.Runtime.Code.Storage.StorageSiteTheme StorageSiteTheme => new() { Appearance = ActiveTheme.Appearance };

  public static Theme Find(string name) => s_themes.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));

  /// <summary>
  /// Makes the named theme the active one; false when there is none of that name.
  /// </summary>
  public static bool TrySetActiveTheme(string name)
  {
    if (Find(name) is not { } theme)
      return false;
    ActiveTheme = theme;
    return true;
  }
}
