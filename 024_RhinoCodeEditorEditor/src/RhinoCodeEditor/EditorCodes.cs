using System.Collections;
using System.Collections.Generic;
using Rhino.Runtime.Code;

namespace RhinoCodeEditor;

/// <summary>
/// The codes open in the editor (in tab order) and their views.
/// </summary>
public sealed class EditorCodes : IReadOnlyList<CodeEditor>
{
  readonly List<CodeEditor> _codes;

  public EditorCodes(List<CodeEditor> codes)
  {
    _codes = codes;
    Editors = new CodeViews(this);
  }

  public CodeViews Editors { get; }

  public CodeEditor this[int index] => _codes[index];
  public int Count => _codes.Count;
  public IEnumerator<CodeEditor> GetEnumerator() => _codes.GetEnumerator();
  IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

  /// <summary>
  /// How each code shows: edited as text, or previewed (read-only) as documents such as markdown
  /// are until they are edited.
  /// </summary>
  public sealed class CodeViews
  {
    readonly EditorCodes _codes;
    readonly HashSet<Code> _previewed = new HashSet<Code>();

    internal CodeViews(EditorCodes codes) => _codes = codes;

    internal RCE Editor => _codes.Count > 0 ? _codes[0].Editor : null;

    public bool IsEditing(Code code) => !_previewed.Contains(code);

    /// <summary>
    /// Shows the active code as editable text.
    /// </summary>
    public void ShowEditContext()
    {
      if (Editor?.ActiveState.ActiveCode is not { } editor)
        return;
      _previewed.Remove(editor.Code);
      editor.Control.ReadOnly = editor.Code.Text.IsReadOnly;
      Editor.ActiveState.RaiseChanged(StateScope.ActiveCodeChange);
    }

    /// <summary>
    /// Shows the active code as a read-only preview.
    /// </summary>
    public void ShowPreviewContext()
    {
      if (Editor?.ActiveState.ActiveCode is not { } editor)
        return;
      _previewed.Add(editor.Code);
      editor.Control.ReadOnly = true;
      Editor.ActiveState.RaiseChanged(StateScope.ActiveCodeChange);
    }
  }
}
