using Eto.Forms;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Opens the find and replace window over the active code.
/// </summary>
[Attributes.CommandId("editor.findReplace", null, Keys.Application | Keys.F)]
internal sealed class FindReplaceCommand : WithCodeCommand
{
  public FindReplaceCommand()
  {
    Title = Localization.LocalizeString("Find and Replace", 613);
    Description = Localization.LocalizeString("Find and replace in active script", 614);
  }

  public override void ExecuteWith(RCE rce) => rce.ShowFindReplace();
}
