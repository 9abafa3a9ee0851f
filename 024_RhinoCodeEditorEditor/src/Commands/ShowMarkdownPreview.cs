/*
 * Switches markdown code to its preview view; enabled for any markdown code, read-only text
 * included, and highlighted while it is not being edited.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.showMarkdownPreview")]
internal sealed class ShowMarkdownPreview : WithCodeCommand
{
  #region Initialization

  public ShowMarkdownPreview()
  {
    Title = Localization.LocalizeString("Show Markdown Preview", 216);
    Description = Localization.LocalizeString("Show markdown preview", 217);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce) => rce.Codes.Editors.ShowPreviewContext();

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    if (rce.ActiveState.ActiveCode?.Code is { } code)
    {
      Enabled &= LanguageSpec.Markdown.Matches(code.Language.Id);
      // The inverse of the editor command's highlight: for writable markdown code that both
      // enable, exactly one of the two is highlighted.
      Highlighted = Enabled && !rce.Codes.Editors.IsEditing(code);
    }
  }

  #endregion Methods
}
