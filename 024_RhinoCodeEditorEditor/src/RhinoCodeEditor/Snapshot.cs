using System;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodeEditor;

/// <summary>
/// What the workspace keeps of one code open in the editor: where the code is stored, and where
/// its caret was. Two snapshots of the same code are equal, wherever their carets are.
/// </summary>
public sealed class Snapshot : IEquatable<Snapshot>, ISerializable
{
  public Uri Uri { get; private set; }

  public int CaretIndex { get; private set; }

  [DataConstructor]
  public Snapshot() { }

  public bool Equals(Snapshot other) => other is not null && Uri == other.Uri;

  public override bool Equals(object obj) => Equals(obj as Snapshot);

  public override int GetHashCode() => Uri?.GetHashCode() ?? 0;

  public void Read(IReader reader)
  {
    if (reader.TryReadString("uri", out var uri) && Uri.TryCreate(uri, UriKind.Absolute, out var u))
      Uri = u;
    if (reader.TryReadInt32("caret", out var caret))
      CaretIndex = caret;
  }

  public void Write(IWriter writer)
  {
    if (Uri is not null && Uri.IsAbsoluteUri)
      writer.WriteString("uri", Uri.AbsoluteUri);
    writer.WriteInt32("caret", CaretIndex);
  }
}
