/*
 * Switches markdown code to its editing view; enabled only for writable markdown code and
 * highlighted while that code is being edited.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.showMarkdownEditor")]
internal sealed class ShowMarkdownEditor : WithCodeCommand
{
  #region Initialization

  public ShowMarkdownEditor()
  {
    Title = Localization.LocalizeString("Show Markdown Editor", 214);
    Description = Localization.LocalizeString("Show markdown editor", 215);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce) => rce.Codes.Editors.ShowEditContext();

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    if (rce.ActiveState.ActiveCode?.Code is { } code)
    {
      Enabled &= LanguageSpec.Markdown.Matches(code.Language.Id) &&
          !code.Text.IsReadOnly;
      // Uses Enabled after narrowing, so a disabled command is never highlighted; with no active
      // code the highlight is left as it was.
      Highlighted = Enabled && rce.Codes.Editors.IsEditing(code);
    }
  }

  #endregion Methods
}
