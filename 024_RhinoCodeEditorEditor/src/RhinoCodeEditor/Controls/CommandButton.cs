using System;
using Eto.Forms;
using RhinoCodeEditor.Editor.Commands;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor.Controls;

/// <summary>
/// A button that runs an editor command and follows its title, tooltip, icon and flags. A compact
/// button shows only the icon.
/// </summary>
public class CommandButton : Button
{
  readonly bool _compact;

  public BaseCommand Command { get; }

  public CommandButton(BaseCommand command, bool compact = false)
  {
    Command = command;
    _compact = compact;
    Click += (s, e) => Command.Execute();
    Command.Changed += (s, e) => Update();
    Update();
  }

  void Update()
  {
    Text = _compact ? string.Empty : Command.Title;
    ToolTip = Command.ToolTip;
    Enabled = Command.Enabled;
    UpdateTheme();
  }

  /// <summary>
  /// Takes the command's icon from the active theme, lit when the command is highlighted.
  /// </summary>
  public void UpdateTheme()
  {
    var style = !Command.Enabled ? IconStyle.Disabled : Command.Highlighted ? IconStyle.Highlighted : IconStyle.Default;
    if (Command.Id is not null && ThemeRegistry.ActiveTheme.TryGetIcon(Command.Id, out var icon, style, IconSize.Compact))
      Image = icon;
    BackgroundColor = ThemeRegistry.ActiveTheme.PanelColor;
    TextColor = ThemeRegistry.ActiveTheme.ActiveTextColor;
  }
}
