/*
 * Serializes an Image as a string "type" tag plus the image itself under "data". Reading switches
 * on that tag to pick Bitmap or Svg, so writer and reader must agree on the tag strings.
 */
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  public sealed class ImageSerializer : DataSerializer<Image>
  {
    public override bool TryWrite(IWriter writer, Image data)
    {
      switch (data)
      {
        case Bitmap bmp:
          writer.WriteString("type", "bitmap");
          writer.Write("data", bmp);
          break;
        case Svg svg:
          writer.WriteString("type", "svg");
          writer.Write("data", svg);
          break;
      }

      return true;
    }

    public override bool TryRead(IReader reader, out Image data)
    {
      if (!reader.TryReadString("type", out var type))
      {
        data = null;

        return false;
      }

      switch (type)
      {
        case "bitmap":
          data = reader.Read<Bitmap>("data");
          
          return true;

        case "svg":
          data = reader.Read<Svg>("data");
          
          return true;
      }

      data = null;

      return false;
    }
  }
}
