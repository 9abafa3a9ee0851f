/*
 * Saves the active code through the editor's SaveCode, asking for a file with a save dialog only
 * when the code has no storage yet; a cancelled dialog or an empty file name saves nothing.
 */
using System;
using Eto.Forms;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Saves the active code into its file; a code with no file yet is saved where the file dialog
/// says.
/// </summary>
[Attributes.CommandId("editor.saveCode", null, Keys.Application | Keys.S)]
internal sealed class SaveCodeCommand : WithCodeCommand
{
  public override StateScope StateScope { get; } = StateScope.AnyEditor | StateScope.CodeTextChange;

  public SaveCodeCommand()
  {
    Title = Localization.LocalizeString("Save", 609);
    Description = Localization.LocalizeString("Save active script", 610);
  }

  public override void ExecuteWith(RCE rce)
  {
    if (rce.ActiveState.ActiveCode is not { } editor)
      return;

    Uri saveAs = null;
    if (!editor.Code.HasStorage)
    {
      using var dialog = new SaveFileDialog { Title = Title };
      if (dialog.ShowDialog(rce.Window) != DialogResult.Ok || string.IsNullOrEmpty(dialog.FileName))
        return;
      // The chosen name is made a full path, so the Uri built from it is absolute.
      saveAs = new Uri(System.IO.Path.GetFullPath(dialog.FileName));
    }

    rce.SaveCode(editor, saveAs);
  }

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    // Lit while the active code has unsaved changes; false when there is no active code.
    Highlighted = rce.ActiveState.ActiveCode?.IsModified ?? false;
  }
}
