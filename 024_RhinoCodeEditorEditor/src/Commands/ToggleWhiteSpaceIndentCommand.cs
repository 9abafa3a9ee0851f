/*
 * Toggles between tab and space indentation in the active language's editor options and shows the
 * current choice as the highlight. Only Python code enables it; any other language disables it.
 * UpdateState and UpdateOptions both recompute enablement and highlight through SetHighlighted
 * after their base calls.
 */
using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleWhitespaceIndents", "editor.toggleGeneric")]
internal sealed class ToggleWhiteSpaceIndentCommand : WithCodeCommand
{
  public override OptionsScope OptionsScope { get; } = OptionsScope.EditingOptions;
  public override StateScope StateScope { get; } = StateScope.CurrentStateChange | StateScope.ActiveCodeChange;

  public ToggleWhiteSpaceIndentCommand()
  {
    Title = Localization.LocalizeString("Toggle Tab/Space Indents", 497);
    Description = Localization.LocalizeString("Toggle using tabs or spaces for indentation", 498);
  }

  public override void ExecuteWith(RCE rce)
  {
    if (rce.ActiveState.ActiveCode?.Code is { } code)
    {
      var options = rce.ActiveOptions.GetEditorOptions(code.Language.Id);
      // The negation lifts over the nullable, so an unset WhiteSpaceIndent gives null and the
      // coalesce passes false.
      rce.ActiveOptions.ToggleWhiteSpaceIndent(!options.WhiteSpaceIndent ?? false);
    }
  }

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    SetHighlighted(rce);
  }

  public override void UpdateOptions(RCE rce)
  {
    base.UpdateOptions(rce);
    SetHighlighted(rce);
  }

  void SetHighlighted(RCE rce)
  {
    // With no active code, Enabled and Highlighted keep the values the base left.
    if (rce.ActiveState.ActiveCode?.Code is { } code)
    {
      if (LanguageSpec.Python.Matches(code.Language.Id))
      {
        var options = rce.ActiveOptions.GetEditorOptions(code.Language.Id);
        // An unset value counts as whitespace indentation when highlighting.
        Highlighted = options.WhiteSpaceIndent ?? true;
        Enabled = true;
      }
      else Enabled = false;
    }
  }
}
