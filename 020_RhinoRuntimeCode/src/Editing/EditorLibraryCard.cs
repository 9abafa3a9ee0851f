using Rhino.Runtime.Code.Display;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// What the editor shows for a library item: its signature, its summary and links.
  /// </summary>
  public sealed class EditorLibraryCard
  {
    public static EditorLibraryCard Empty { get; } = new EditorLibraryCard(string.Empty, UriSet.Empty);

    public EditorLibraryCard(string repr, UriSet links) : this(repr, string.Empty, links) { }

    public EditorLibraryCard(string repr, string summary, UriSet links)
    {
      Repr = repr ?? string.Empty;
      Summary = summary ?? string.Empty;
      Links = links ?? UriSet.Empty;
    }

    public string Repr { get; }
    public string Summary { get; }
    public UriSet Links { get; }

    public override string ToString() => Repr;
  }
}
