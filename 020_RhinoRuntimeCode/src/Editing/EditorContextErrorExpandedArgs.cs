using System;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Event data for an error expanded in an edit context: its text position and message.
  /// </summary>
  public sealed class EditorContextErrorExpandedArgs : EventArgs
  {
    public TextPosition Position { get; }
    public string Message { get; }
    public EditorContextErrorExpandedArgs(TextPosition position, string message)
    {
      Position = position;
      Message = message;
    }
  }
}
