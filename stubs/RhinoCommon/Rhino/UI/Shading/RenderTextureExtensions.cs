// Stand-in for the host's texture export as an image: the texture is drawn through its evaluator and saved.
using System;
using System.Drawing.Imaging;
using Rhino.Render;

namespace Rhino.UI.Shading
{
  public static class RenderTextureExtensions
  {
    /// <summary>Draws the texture over the unit square into a width x height image and saves it in the format its extension names (bmp, jpg, png, tif; others as png). False when the texture has no colours to draw or the file can't be written.</summary>
    public static bool SaveAsImage(this RenderTexture texture, string fullPath, int width, int height, int depth)
    {
      if (texture == null || string.IsNullOrEmpty(fullPath) || width < 1 || height < 1) return false;
      ImageFormat format;
      switch (System.IO.Path.GetExtension(fullPath).ToLowerInvariant())
      {
        case ".bmp": format = ImageFormat.Bmp; break;
        case ".jpg": case ".jpeg": case ".jpe": format = ImageFormat.Jpeg; break;
        case ".tif": case ".tiff": format = ImageFormat.Tiff; break;
        default: format = ImageFormat.Png; break;
      }
      try
      {
        var bitmap = new System.Drawing.Bitmap(width, height, PixelFormat.Format32bppArgb);
        using (bitmap)
        {
          if (!texture.GenerateTextureSimulation(ref bitmap, RenderTexture.TextureEvaluatorFlags.Normal)) return false;
          bitmap.Save(fullPath, format);
        }
        return true;
      }
      catch (Exception e) when (e is System.IO.IOException || e is UnauthorizedAccessException || e is System.Runtime.InteropServices.ExternalException)
      {
        return false;
      }
    }
  }
}
