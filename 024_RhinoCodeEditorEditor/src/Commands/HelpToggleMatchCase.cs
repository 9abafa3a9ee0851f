/*
 * Flips the help panel's match-case flag and highlights the command with the resulting value.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleHelpMatchCase")]
internal sealed class HelpToggleMatchCase : WithInitCommand
{
  #region Initialization

  public HelpToggleMatchCase()
  {
    Title = Localization.LocalizeString("Toggle Match Case (Help Panel)", 104);
    Description = Localization.LocalizeString("Toggle matching case in help panel", 105);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce)
  {
    rce.Browser.Help.MatchCase = !rce.Browser.Help.MatchCase;
    // Read back after the flip, so the highlight shows the value just written; it only updates
    // when this command executes.
    Highlighted = rce.Browser.Help.MatchCase;
  }

  #endregion Methods
}
