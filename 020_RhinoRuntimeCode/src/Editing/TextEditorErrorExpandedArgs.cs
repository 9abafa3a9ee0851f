/*
 * Immutable event data carrying an error's text position and message, both fixed at construction.
 */
using System;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Editing
{
  public sealed class TextEditorErrorExpandedArgs : EventArgs
  {
    public TextPosition Position { get;  }
    public string Message { get;  }
    public TextEditorErrorExpandedArgs(TextPosition position, string message)
      : base()
    {
      this.Position = position;
      // Stored as given; a null message is not rejected.
      this.Message = message;
    }
  }
}
