/*
 * Flips the layout option that shows the console tray and mirrors that option as the command's
 * highlight.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleConsole")]
internal sealed class ConsoleToggleCommand : BaseCommand
{
  #region Properties

  public override OptionsScope OptionsScope { get; } = OptionsScope.LayoutOptions;
  public override StateScope StateScope { get; } = StateScope.AnyEditor;

  #endregion Properties

  #region Initialization

  public ConsoleToggleCommand()
  {
    Title = Localization.LocalizeString("Toggle Console", 134);
    Description = Localization.LocalizeString("Toggle console tray", 126);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce) => rce.ActiveOptions.ShowConsole = !rce.ActiveOptions.ShowConsole;
  public override void UpdateOptions(RCE rce) => Highlighted = rce.ActiveOptions.ShowConsole;

  public override void UpdateState(RCE rce)
  {
    // Both Unloaded and Unloading disable it; any other state enables it only when a code editor
    // is active, overwriting earlier values.
    switch (rce.ActiveState.CurrentState)
    {
      case EditorState.Unloaded:
      case EditorState.Unloading:
        Enabled = false;
        break;
      default:
        Enabled = rce.ActiveState.ActiveCode != null;
        break;
    }
  }

  #endregion Methods
}
