/*
 * Flips whether the help panel search includes properties and highlights the command with the new
 * value; the class carries the DeactivatedCommand attribute.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.DeactivatedCommand]
[Attributes.CommandId("editor.toggleHelpMatchProperty")]
internal sealed class HelpToggleMatchProperty : WithInitCommand
{
  #region Initialization

  public HelpToggleMatchProperty()
  {
    Title = Localization.LocalizeString("Toggle Search Properties", 107);
    Description = Localization.LocalizeString("Toggle including properties in search", 418);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce)
  {
    rce.Browser.Help.MatchProperty = !rce.Browser.Help.MatchProperty;
    // Read back after the flip, so the highlight matches the new setting, but it refreshes only
    // when this command runs.
    Highlighted = rce.Browser.Help.MatchProperty;
  }

  #endregion Methods
}
