/*
 * Each instance stands for one theme, with a command id built from the theme's name; running it
 * makes that theme the registry's active one.
 */
using Rhino.UI;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Makes one theme the active one ("editor.theme.dark"); lit while it is.
/// </summary>
internal sealed class ThemeCommand : WithEnabledCommand
{
  public Theme Theme { get; }

  public override OptionsScope OptionsScope { get; } = OptionsScope.StyleOptions;

  public ThemeCommand(Theme theme) : base("editor.theme." + theme.Name)
  {
    Theme = theme;
    Title = string.Format(Localization.LocalizeString("{0} Theme", 615), theme.Name);
    Description = string.Format(Localization.LocalizeString("Use the {0} theme", 616), theme.Name);
  }

  public override void ExecuteWith(RCE rce) => ThemeRegistry.ActiveTheme = Theme;

  /// <summary>
  /// Lit only when the registry holds this very theme object, compared by reference rather than by
  /// name.
  /// </summary>
  public override void UpdateOptions(RCE rce) => Highlighted = ReferenceEquals(ThemeRegistry.ActiveTheme, Theme);
}
