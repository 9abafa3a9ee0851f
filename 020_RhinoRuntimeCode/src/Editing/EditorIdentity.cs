using System;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Names an editor: a display name and a dotted taxonomy (e.g. "mcneel.editors.text") that
  /// identifies it; two identities are equal when their taxonomies are (ignoring case).
  /// </summary>
  public sealed class EditorIdentity : IEquatable<EditorIdentity>
  {
    public string Name { get; }
    public string Taxonomy { get; }

    public EditorIdentity(string name, string taxonomy)
    {
      if (string.IsNullOrEmpty(name)) throw new ArgumentNullException(nameof(name));
      if (string.IsNullOrEmpty(taxonomy)) throw new ArgumentNullException(nameof(taxonomy));
      Name = name;
      Taxonomy = taxonomy;
    }

    public bool Equals(EditorIdentity other) => other is not null && string.Equals(Taxonomy, other.Taxonomy, StringComparison.OrdinalIgnoreCase);
    public override bool Equals(object obj) => Equals(obj as EditorIdentity);
    public override int GetHashCode() => StringComparer.OrdinalIgnoreCase.GetHashCode(Taxonomy);
    public static bool operator ==(EditorIdentity left, EditorIdentity right) => left is null ? right is null : left.Equals(right);
    public static bool operator !=(EditorIdentity left, EditorIdentity right) => !(left == right);
    public override string ToString() => $"{Name} ({Taxonomy})";
  }
}
