/*
 * Describes one browsable library entry with its kind, link, name, card and attribute flags,
 * replacing a null name or card with empty values.
 */
using System;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// A leaf of an editor library: a member (field, property, method, event, value).
  /// </summary>
  public class EditorLibraryEntry
  {
    /// <summary>
    /// Builds a Module-kind entry that stands for a whole library, taking its link and name from
    /// the library's Base and Name.
    /// </summary>
    public EditorLibraryEntry(EditorLibrary library, EditorLibraryCard card, EditorLibraryAttribute attributes)
      : this(EditorLibraryKind.Module, library.Base, library.Name, card, attributes) { }

    public EditorLibraryEntry(EditorLibraryKind kind, Uri uri, string name, EditorLibraryCard card, EditorLibraryAttribute attributes)
    {
      Kind = kind;
      Uri = uri;
      Name = name ?? string.Empty;
      // A null card falls back to the shared empty card, so Card is never null.
      Card = card ?? EditorLibraryCard.Empty;
      Attributes = attributes;
    }

    public EditorLibraryKind Kind { get; }
    public Uri Uri { get; }
    public string Name { get; }
    public EditorLibraryCard Card { get; }
    public EditorLibraryAttribute Attributes { get; }

    public override string ToString() => Name;
  }
}
