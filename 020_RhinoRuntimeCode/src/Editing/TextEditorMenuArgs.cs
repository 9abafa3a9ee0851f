/*
 * Immutable event data for a menu request, holding a text range and integer X and Y values set
 * once at construction.
 */
using System;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Editing
{
  public sealed class TextEditorMenuArgs : EventArgs
  {
    public TextRange Range { get; }
    public int X { get; }
    public int Y { get; }
    public TextEditorMenuArgs(TextRange range, int x, int y)
      : base()
    {
      this.Range = range;
      this.X = x;
      this.Y = y;
    }
  }
}
