using Eto.Forms;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Runs the active code; its output and errors show in the console.
/// </summary>
[Attributes.CommandId("editor.runCode", null, Keys.F5)]
internal sealed class RunCodeCommand : WithCodeExecutableCommand
{
  public RunCodeCommand()
  {
    Title = Localization.LocalizeString("Run", 611);
    Description = Localization.LocalizeString("Run active script", 612);
  }

  public override void ExecuteWith(RCE rce) => rce.RunCode(rce.ActiveState.ActiveCode);
}
