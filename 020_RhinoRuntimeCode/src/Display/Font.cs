/*
 * Represents a font family and point size with value equality, serialized as a family string and a
 * float size.
 */
using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// A font of editor and view themes: a family name and a size in points.
  /// </summary>
  public struct Font : IEquatable<Font>, ISerializable
  {
    public Font(string family, float size)
    {
      // A null family becomes empty here, but a default struct still has a null Family, which
      // GetHashCode and Write guard against.
      Family = family ?? string.Empty;
      Size = size;
    }

    public string Family { get; private set; }
    public float Size { get; private set; }

    public static bool operator ==(Font left, Font right) => left.Equals(right);
    public static bool operator !=(Font left, Font right) => !left.Equals(right);
    /// <summary>
    /// Sizes are compared exactly, so 12 and 12.0001 count as different fonts.
    /// </summary>
    public bool Equals(Font other) => Family == other.Family && Size == other.Size;
    public override bool Equals(object obj) => obj is Font f && Equals(f);
    public override int GetHashCode() => (Family?.GetHashCode() ?? 0) ^ Size.GetHashCode();
    public override string ToString() => $"{Family} {Size}";

    public void Read(IReader reader)
    {
      Family = reader.ReadString("family");
      // The size is optional when reading; when it is missing, the previous size stays.
      if (reader.TryReadFloat("size", out float size))
        Size = size;
    }

    public void Write(IWriter writer)
    {
      writer.WriteString("family", Family ?? string.Empty);
      writer.WriteFloat("size", Size);
    }
  }
}
