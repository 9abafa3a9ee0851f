using System;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Event data carrying the template whose code an edit context asks to open.
  /// </summary>
  public sealed class EditorContextOpenCodeArgs : EventArgs
  {
    public Template Template { get; }
    public EditorContextOpenCodeArgs(Template template) => Template = template;
  }
}
