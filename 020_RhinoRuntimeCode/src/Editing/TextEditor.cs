#pragma warning disable IDE1006 // Naming Styles

using Rhino.Runtime.Code.Text;

#nullable enable

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Base class that provides the implementation for interacting with a code editor.
  /// </summary>
  /// <typeparam name="TWidget">Widget class type.</typeparam>
  public abstract class TextEditor<TWidget> : TextEditor<TWidget, Code>
    where TWidget : class
  {
    /// <summary>
    /// Fixes the document type to Code for editors that need only the widget type.
    /// </summary>
    protected TextEditor(Code code, EditorOptions options, EditorTheme theme) : base(code, options, theme)
    {
    }
  }
}
