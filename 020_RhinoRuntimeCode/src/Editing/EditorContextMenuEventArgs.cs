using System;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Event data for an edit context's context menu: the text range it is over and its X/Y point.
  /// </summary>
  public sealed class EditorContextMenuEventArgs : EventArgs
  {
    public TextRange Range { get; }
    public int X { get; }
    public int Y { get; }
    public EditorContextMenuEventArgs(TextRange range, int x, int y)
    {
      Range = range;
      X = x;
      Y = y;
    }
  }
}
