/*
 * Flips whether the help panel search includes methods and highlights the command with the new
 * value; the class carries the DeactivatedCommand attribute.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.DeactivatedCommand]
[Attributes.CommandId("editor.toggleHelpMatchMethod")]
internal sealed class HelpToggleMatchMethod : WithInitCommand
{
  #region Initialization

  public HelpToggleMatchMethod()
  {
    Title = Localization.LocalizeString("Toggle Search Methods", 106);
    Description = Localization.LocalizeString("Toggle including methods in search", 382);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce)
  {
    rce.Browser.Help.MatchMethod = !rce.Browser.Help.MatchMethod;
    // Read back after the flip, so the highlight matches the new setting, but it refreshes only
    // when this command runs.
    Highlighted = rce.Browser.Help.MatchMethod;
  }

  #endregion Methods
}
