using RhinoCodeEditor;

namespace RhinoCodePlatform.Rhino3D.GH
{
  /// <summary>
  /// Generic parent class for commands that work on a script context
  /// </summary>
  public abstract class ScriptContextCommand<TScript> : CodeEditorCommand where TScript : Script
  {
    protected ScriptContext<TScript> m_context;

    /// <summary>
    /// The editor passed to the base command is taken from the context, so context must not be
    /// null.
    /// </summary>
    public ScriptContextCommand(string id, ScriptContext<TScript> context, string iconId) :
      base(id, context.ScriptEditor.CodeEditor, iconId)
    {
      m_context = context;
    }
  }
}
