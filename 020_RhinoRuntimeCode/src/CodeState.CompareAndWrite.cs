using System;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Comparison and writing of a code state. A state is a snapshot taken when it is made, so it
  /// is written but not read back into.
  /// </summary>
  public partial class CodeState
  {
    public int CompareTo(ICode other)
    {
      if (other is null)
        return 1;
      return string.CompareOrdinal(Title, other.Title);
    }

    /// <summary>
    /// Two states are equal when they come from the same code with the same signature.
    /// </summary>
    public bool Equals(ICode other)
      => other is not null && Id == other.Id && Signature == other.Signature;

    public override bool Equals(object obj) => Equals(obj as ICode);

    public override int GetHashCode() => Id.GetHashCode();

    public void Read(IReader reader)
      => throw new NotSupportedException("A code state is a snapshot and cannot be read into");

    public void Write(IWriter writer)
    {
      writer.WriteGuid("id", Id);
      writer.Write("language", LanguageSpec);
      writer.WriteString("title", Title);
      writer.WriteString("description", Description);
      writer.WriteString("text", Storage.StorageCharData.ToBase64(Text));
      if (Uri is not null)
        writer.WriteUri("uri", Uri);
      writer.WriteArray("inputs", Inputs.ToArray());
      writer.WriteArray("outputs", Outputs.ToArray());
    }
  }
}
