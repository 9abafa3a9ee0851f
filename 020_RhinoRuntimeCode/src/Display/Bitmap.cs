/*
 * Holds encoded image bytes and a size, serialized as a base64 string under "bytes" together with
 * an integer "size".
 */
using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// An encoded raster image (PNG bytes) of a square size in pixels.
  /// </summary>
  public sealed class Bitmap : Image
  {
    [DataConstructor]
    Bitmap() { }

    public Bitmap(byte[] data, int size)
    {
      // Null data is refused, so Data is never null after construction; the size is stored as
      // given and is not checked against the bytes.
      Data = data ?? throw new ArgumentNullException(nameof(data));
      Size = size;
    }

    public byte[] Data { get; private set; } = Array.Empty<byte>();
    public int Size { get; private set; }

    public override void Read(IReader reader)
    {
      // The inverse of Write: the base64 text is decoded back to the same bytes.
      Data = Convert.FromBase64String(reader.ReadString("bytes"));
      Size = reader.ReadInt32("size");
    }

    public override void Write(IWriter writer)
    {
      writer.WriteString("bytes", Convert.ToBase64String(Data));
      writer.WriteInt32("size", Size);
    }
  }
}
