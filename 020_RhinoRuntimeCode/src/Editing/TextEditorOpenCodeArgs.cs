/*
 * Immutable event data carrying a single Template, assigned once in the constructor and never
 * changed.
 */
using System;

namespace Rhino.Runtime.Code.Editing
{
  public sealed class TextEditorOpenCodeArgs : EventArgs
  {
    public Template Template { get; }
    public TextEditorOpenCodeArgs(Template template)
      : base()
    {
      this.Template = template;
    }
  }
}
