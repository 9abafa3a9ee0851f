/*
 * Models one node of a library tree. Its kind, Uri, title, card and attributes are fixed at
 * construction. Add appends child paths and entries, and Reset clears them. A null title or card
 * becomes an empty value, so ToString never returns null.
 */
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// A branch of an editor library (namespace, type, member group) with the paths and entries
  /// found when it was expanded. Reset empties it again.
  /// </summary>
  public class EditorLibraryPath
  {
    readonly List<EditorLibraryPath> m_paths = new List<EditorLibraryPath>();
    readonly List<EditorLibraryEntry> m_entries = new List<EditorLibraryEntry>();

    /// <summary>
    /// With no title given, the card's Repr is the title, or an empty string when the card is null.
    /// </summary>
    public EditorLibraryPath(EditorLibraryKind kind, Uri uri, EditorLibraryCard card, EditorLibraryAttribute attributes)
      : this(kind, uri, card?.Repr ?? string.Empty, card, attributes) { }

    public EditorLibraryPath(EditorLibraryKind kind, Uri uri, string title, EditorLibraryCard card, EditorLibraryAttribute attributes)
    {
      Kind = kind;
      Uri = uri;
      Title = title ?? string.Empty;
      Card = card ?? EditorLibraryCard.Empty;
      Attributes = attributes;
    }

    public EditorLibraryKind Kind { get; }
    public Uri Uri { get; }
    public string Title { get; }
    public EditorLibraryCard Card { get; }
    public EditorLibraryAttribute Attributes { get; }

    /// <summary>
    /// These views wrap the live lists, so later Adds show through a view a caller already holds.
    /// </summary>
    public IReadOnlyList<EditorLibraryPath> Paths => m_paths;
    public IReadOnlyList<EditorLibraryEntry> Entries => m_entries;

    /// <summary>
    /// Nothing here rejects null or duplicate children.
    /// </summary>
    public void Add(EditorLibraryPath path) => m_paths.Add(path);
    public void Add(EditorLibraryEntry entry) => m_entries.Add(entry);

    /// <summary>
    /// Only the children are cleared; kind, title, card and attributes stay.
    /// </summary>
    public void Reset()
    {
      m_paths.Clear();
      m_entries.Clear();
    }

    public override string ToString() => Title;
  }
}
