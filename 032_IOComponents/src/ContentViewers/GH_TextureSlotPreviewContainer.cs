/*
 * Previews a texture slot over a checkerboard background. When the slot has an enabled texture,
 * the texture is simulated into a cached bitmap through the base GetImage path and stretched over
 * the whole region. If an Amount is set, the texture is also blended toward the slot's colour or
 * number. Otherwise, or when the texture is disabled or missing, the region is filled with the
 * slot colour, or with a gray from the slot number. When neither is set, only the checkerboard
 * shows.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Render;
using Rhino;
using Rhino.Geometry;
using Rhino.Render;

namespace IOComponents.ContentViewers
{
  public class GH_TextureSlotPreviewContainer : GH_ImagePreviewContainer
  {
    /// <summary>
    /// May be null, in which case Render draws nothing and returns false.
    /// </summary>
    internal ModelTextureSlot m_textureSlot;

    public GH_TextureSlotPreviewContainer(IGH_ActiveObject owner, ModelTextureSlot textureSlot) :
      base(owner)
    {
      m_textureSlot = textureSlot;
    }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      if (m_textureSlot == null)
      {
        return false;
      }

      if (!Internal_Render_Content(G, region, alpha))
        return false;
      return true;
    }

    protected override Image CreateImage(Size size)
    {
      if (m_textureSlot?.Texture != null)
      {
        Bitmap screen_bitmap = new Bitmap(size.Width, size.Height);
        // A failed simulation disposes the bitmap and returns null, which makes GetImage stop
        // retrying for this container.
        if (!m_textureSlot.Texture.AsRenderTexture().GenerateTextureSimulation(ref screen_bitmap, RenderTexture.TextureEvaluatorFlags.Normal))
        {
          screen_bitmap.Dispose();
        }
        else
        {
          return screen_bitmap;
        }
      }
      return null;
    }

    private bool Internal_Render_Content(Graphics G, RectangleF region, int alpha)
    {
      if (m_textureSlot == null)
      {
        return false;
      }

      // Drawn first, so transparent or partly covering content shows the checker pattern
      // underneath.
      RenderCheckerBackground(G, region, alpha);

      if (m_textureSlot.Texture != null)
      {
        if (m_textureSlot.Enabled == true)
        {
          // The image is stretched to the full region, not fitted and centred as in the base
          // Render.
          Image image = GetImage(G, GH_Convert.ToSize(region.Size));
          if (image != null)
          {
            InterpolationMode old_mode = G.InterpolationMode;
            G.InterpolationMode = InterpolationMode.HighQualityBicubic;

            if (m_textureSlot.Amount != null)
            {
              // f is the weight of the slot colour: Amount 0.75 gives f = 0.25, Amount 1 or more
              // leaves the texture unchanged, and Amount 0 or less shows only the colour.
              float f = (float)RhinoMath.Clamp(1.0 - m_textureSlot.Amount.Value, 0.0, 1.0);
              Color color = Color.Empty;

              // When neither colour nor number is set, Color.Empty has zero channels, so the
              // texture is blended toward black.
              if (m_textureSlot.Color != null)
              {
                color = m_textureSlot.Color.Value.AsSystemColor();
              }
              else if (m_textureSlot.Number != null)
              {
                // The number is read as a 0..1 gray level, e.g. 0.5 gives (int)127.5 = 127; values
                // outside the range clamp to black or white.
                int val = (int)RhinoMath.Clamp(m_textureSlot.Number.Value * 255.0, 0.0, 255.0);
                color = Color.FromArgb(val, val, val);
              }

              float r = (color.R / 255.0f) * f;
              float g = (color.G / 255.0f) * f;
              float b = (color.B / 255.0f) * f;

              // Each output channel is (1 - f) times the source channel plus the colour term. With
              // f = 0.25 and a pure red colour, red becomes 0.75·src + 0.25 and green and blue
              // become 0.75·src, while alpha passes through.
              ColorMatrix matrix = new ColorMatrix(new float[][]
              {
                new float[] {(1.0f - f),         0.0f,               0.0f,               0.0f, 0.0f},
                new float[] {0.0f,               (1.0f - f),         0.0f,               0.0f, 0.0f},
                new float[] {0.0f,               0.0f,               (1.0f - f),         0.0f, 0.0f},
                new float[] {0.0f,               0.0f,               0.0f,           1.0f, 0.0f},
                new float[] {r,                  g,                  b,              0.0f, 1.0f}
              });

              using (ImageAttributes attributes = new ImageAttributes())
              {
                attributes.SetColorMatrix(matrix);
                G.DrawImage(image, new Rectangle((int)region.Location.X, (int)region.Location.Y, (int)region.Width, (int)region.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes);
              }
            }
            else
            {
              // Without an amount, the texture is only faded by the preview alpha.
              ColorMatrix matrix = new ColorMatrix { Matrix33 = (float)(alpha / 255.0f) };

              using (ImageAttributes attributes = new ImageAttributes())
              {
                attributes.SetColorMatrix(matrix);
                G.DrawImage(image, new Rectangle((int)region.Location.X, (int)region.Location.Y, (int)region.Width, (int)region.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes);
              }
            }
            G.InterpolationMode = old_mode;
          }
        }
        else
        {
          // A disabled texture is shown as the slot's plain colour or number value instead of the
          // image.
          if (m_textureSlot.Color != null)
          {
            using (SolidBrush B = new SolidBrush(Color.FromArgb(alpha, m_textureSlot.Color.Value.AsSystemColor())))
            {
              G.FillRectangle(B, region);
            }
          }
          else if (m_textureSlot.Number != null)
          {
            int val = (int)RhinoMath.Clamp(m_textureSlot.Number.Value * 255.0, 0.0, 255.0);
            using (SolidBrush B = new SolidBrush(Color.FromArgb(alpha, val, val, val)))
            {
              G.FillRectangle(B, region);
            }
          }
        }
      }
      else
      {
        // Without a texture, the slot previews its colour, or the gray level from its number, in
        // the same way.
        if (m_textureSlot.Color != null)
        {
          using (SolidBrush B = new SolidBrush(Color.FromArgb(alpha, m_textureSlot.Color.Value.AsSystemColor())))
          {
            G.FillRectangle(B, region);
          }
        }
        else if (m_textureSlot.Number != null)
        {
          int val = (int)RhinoMath.Clamp(m_textureSlot.Number.Value * 255.0, 0.0, 255.0);
          using (SolidBrush B = new SolidBrush(Color.FromArgb(alpha, val, val, val)))
          {
            G.FillRectangle(B, region);
          }
        }
      }

      return true;
    }
  }
}
