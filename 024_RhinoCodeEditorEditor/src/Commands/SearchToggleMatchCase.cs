/*
 * Flips match case in the search panel, then pushes the panel's resulting criteria into the active
 * state so the active search uses it.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleMatchCase")]
internal sealed class SearchToggleMatchCase : WithCodeCommand
{
  #region Initialization

  public SearchToggleMatchCase()
  {
    Title = Localization.LocalizeString("Toggle Match Case (Search Panel)", 381);
    Description = Localization.LocalizeString("Toggle matching case in search panel", 417);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce)
  {
    rce.Browser.Search.MatchCase = !rce.Browser.Search.MatchCase;
    // Must follow the flip so the active criteria carry the new match-case value.
    rce.ActiveState.ActiveSearchCriteria = rce.Browser.Search.Criteria;
    Highlighted = rce.Browser.Search.MatchCase;
  }

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    // The OR keeps the base result and also enables the command while code is being debugged.
    Enabled |= rce.ActiveState.CurrentState == EditorState.DebuggingCode;
  }

  #endregion Methods
}
