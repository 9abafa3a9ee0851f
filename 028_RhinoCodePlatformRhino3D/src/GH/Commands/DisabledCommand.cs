/*
 * Defines an editor command that is always off: each state change forces it disabled again, and
 * running it does nothing.
 */
using RhinoCodeEditor;
using RhinoCodeEditor.Commands;

namespace RhinoCodePlatform.Rhino3D.GH.Commands
{
  internal class DisabledCommand: BaseCommand
  {
    public DisabledCommand(CodeEditor editor, IScriptObject scriptObj) : 
    base("ghEditor.disabled", editor, scriptObj)
    {
      
    }
    
    public override void OnStateChanged()
    {
      Enabled = false;
    }

    public override void OnExecute(CommandArgs args) { }
  }
}
