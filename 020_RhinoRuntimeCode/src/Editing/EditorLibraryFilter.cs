using System;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Which library items to show: the kinds, and text their signature contains (any case).
  /// </summary>
  public sealed class EditorLibraryFilter
  {
    public EditorLibraryFilter(string text, EditorLibraryKind kinds)
    {
      Text = text ?? string.Empty;
      Kinds = kinds;
    }

    public string Text { get; }
    public EditorLibraryKind Kinds { get; }

    public bool MatchesKind(EditorLibraryKind kind) => (Kinds & kind) != 0;

    public bool Matches(string repr)
      => Text.Length == 0 || (repr ?? string.Empty).IndexOf(Text, StringComparison.OrdinalIgnoreCase) >= 0;
  }
}
