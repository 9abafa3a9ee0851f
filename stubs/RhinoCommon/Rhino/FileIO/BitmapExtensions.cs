// Stand-in for the host's conversion of an in-memory bitmap into a texture file: the bitmap is saved as
// a PNG named after its CRC in the host's texture folder (in the temporary folder) and referenced by path.
using System.Drawing;
using System.IO;

namespace Rhino.FileIO
{
  public static class BitmapExtensions
  {
    /// <summary>The folder the converted bitmaps are saved in.</summary>
    public static string TextureFolder => Path.Combine(Path.GetTempPath(), "Host", "EmbeddedTextures");

    /// <summary>Saves the bitmap as "&lt;crc&gt;.png" (once per CRC) and returns a reference to that file; null without a bitmap.</summary>
    public static FileReference BitmapAsTextureFileReference(this Bitmap bitmap, uint crc)
    {
      if (bitmap == null) return null;
      Directory.CreateDirectory(TextureFolder);
      var path = Path.Combine(TextureFolder, crc.ToString(System.Globalization.CultureInfo.InvariantCulture) + ".png");
      if (!File.Exists(path)) bitmap.Save(path, System.Drawing.Imaging.ImageFormat.Png);
      return new FileReference(path, null, ContentHash.CreateFromFile(path), FileReferenceStatus.FileFound);
    }
  }
}
