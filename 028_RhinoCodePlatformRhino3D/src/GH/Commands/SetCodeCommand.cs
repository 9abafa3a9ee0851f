/*
 * Replaces the active code's text with the editor's selected template and then closes the preview.
 */
using Eto.Forms;

using Rhino.Runtime.Code.Text;

using RhinoCodeEditor;
using RhinoCodeEditor.Commands;

namespace RhinoCodePlatform.Rhino3D.GH.Commands
{
  internal class SetCodeCommand : BaseCommand
  {
    public SetCodeCommand(CodeEditor editor, IScriptObject scriptObj) :
    base("editor.templatesOpenItem", editor, scriptObj)
    {
      Title = "Set Template";
      Description = "Use template code for this component script";
    }

    public override void OnExecute(CommandArgs args)
    {
      var code = m_editor.ActiveCode;
      // With no active code or no selected template, the command quietly does nothing.
      if (code is null)
        return;
      var template = m_editor.SelectedTemplate;
      if (template is null)
        return;

      // Only existing non-empty code asks for confirmation, and any answer but Yes leaves it
      // untouched.
      if (!string.IsNullOrEmpty(code.Text) &&
          m_editor.PromptQuestion("Are you sure you want to replace existing code with template?",
              MessageBoxType.Question, false, false) != DialogResult.Yes)
        return;

      code.Text.Set(template.Text);
      m_editor.ClosePreview();
    }
  }
}
