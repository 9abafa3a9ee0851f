/*
 * Draws a canvas preview of one texture slot of a render material. When the slot holds an enabled
 * texture, a texture simulation bitmap is generated once and cached, then drawn blended toward the
 * slot's colour or number by its amount. Otherwise the region is filled with that colour, or with
 * a grey taken from the number. Background drawing is shared with
 * GH_RenderContentPreviewContainer, and replacing the slot drops the cached bitmap so the next
 * Render builds a new one.
 */
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Rhino;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Holds the slot and the last generated bitmap; only the bitmap is released by Dispose.
    /// </summary>
    public class GH_TextureSlotPreviewContainer : GH_PreviewContainer
    {
        internal Grasshopper.Rhinoceros.Render.ModelTextureSlot m_textureSlot;
        private Bitmap m_preview_bitmap;

        public GH_TextureSlotPreviewContainer(IGH_ActiveObject owner, Grasshopper.Rhinoceros.Render.ModelTextureSlot textureSlot) : base(owner) 
        {
            m_textureSlot = textureSlot;
        }
        
        public override void Dispose()
        {
            m_preview_bitmap?.Dispose();
            m_preview_bitmap = null;
        }

        /// <summary>
        /// Assigning a different slot disposes the cached bitmap so the next render regenerates it
        /// from the new texture.
        /// </summary>
        public Grasshopper.Rhinoceros.Render.ModelTextureSlot TextureSlot
        {
            get => m_textureSlot;
            set
            {
                if (ReferenceEquals(m_textureSlot, value)) return;
                m_textureSlot = value;
                PreviewBitmap = null;
            }
        }

        /// <summary>
        /// Assigning a different bitmap disposes the previous one; reassigning the same instance
        /// does nothing.
        /// </summary>
        internal Bitmap PreviewBitmap
        {
            get => m_preview_bitmap;
            set
            {
                if (ReferenceEquals(m_preview_bitmap, value)) return;
                m_preview_bitmap?.Dispose();
                m_preview_bitmap = value;
            }
        }

        public override void Render(Graphics G, int alpha)
        {
            if (ReferenceEquals(m_textureSlot, null)) return;

            GH_RenderContentPreviewContainer.Render_Background(G, Region, alpha);
            Internal_Render_Content(G, alpha);

        }

        /// <summary>
        /// Generates a bitmap at the given size from the slot's texture. On failure the new bitmap
        /// is disposed and the existing cache is returned, and a slot without a texture also
        /// returns the cache unchanged.
        /// </summary>
        private Bitmap GetBitmap(int width, int height)
        {
            if (m_textureSlot is null) return null;
            if (m_textureSlot.Texture is not null)
            {
                var bitmap = new Bitmap(width, height);
                if (m_textureSlot.Texture.AsRenderTexture().GenerateTextureSimulation(ref bitmap))
                    PreviewBitmap = bitmap;
                else
                    bitmap.Dispose();
            }
            return PreviewBitmap;
        }

        private void Internal_Render_Content(Graphics G, int alpha)
        {
            if (ReferenceEquals(m_textureSlot, null)) return;

            double f2 = 0.00392156862745098 * alpha;
            // At zero alpha nothing beyond the background is drawn, not even the shadow or the
            // border.
            if (alpha > 0)
            {
                if (m_textureSlot.Texture is not null && m_textureSlot.Enabled == true) 
                {
                    // Requires the owner to be a Component_RenderContentPreview; the bitmap is
                    // square with a side of twice MaxBitmapSize.
                    int maxBitmapSize = (m_owner as Component_RenderContentPreview).MaxBitmapSize * 2;
                    Bitmap bitmap = PreviewBitmap ?? GetBitmap(maxBitmapSize, maxBitmapSize);
                    if (bitmap != null)
                    {
                        InterpolationMode interpolationMode = G.InterpolationMode;
                        G.InterpolationMode = InterpolationMode.HighQualityBicubic;
                        if (m_textureSlot.Amount.HasValue)
                        {
                            // amount is the weight of the flat colour: an Amount of 0.75 gives
                            // 0.25, and Amounts outside 0..1 clamp the weight to 0 or 1.
                            float amount = (float)RhinoMath.Clamp(1 - m_textureSlot.Amount.Value, 0, 1);
                            // With neither a colour nor a number the colour stays Empty, whose
                            // channels are zero, so the image blends toward black.
                            Color color = Color.Empty;
                            if (m_textureSlot.Color != null)
                            {
                                color = m_textureSlot.Color.Value.AsSystemColor();
                            }
                            else if (m_textureSlot.Number != null)
                            {
                                // Number is read as a 0..1 grey: 0.5 gives 127.5, which is
                                // truncated to 127.
                                int val = (int)RhinoMath.Clamp(m_textureSlot.Number.Value * 255, 0, 255);
                                color = Color.FromArgb(val, val, val);
                            }

                            float r = color.R / 255f * amount;
                            float g = color.G / 255f * amount;
                            float b = color.B / 255f * amount;
                            // Each output channel is source * (1 - amount) + colour * amount. With
                            // amount 0.25 and red, R becomes 0.75 R + 0.25, and G and B are scaled
                            // by 0.75. The alpha row is identity, so the canvas alpha does not
                            // fade this image.
                            ColorMatrix colorMatrix = new ColorMatrix(new float[][]
                            {
                                new float[] {1 - amount, 0, 0, 0, 0},
                                new float[] {0, 1 - amount, 0, 0, 0},
                                new float[] {0, 0, 1 - amount, 0, 0 },
                                new float[] {0, 0, 0, 1, 0},
                                new float[] {r, g, b, 0, 1 }
                            });
                             
                            using (ImageAttributes imageAttr = new ImageAttributes())
                            {
                                imageAttr.SetColorMatrix(colorMatrix);
                                G.DrawImage(bitmap, new Rectangle((int)Region.Location.X, (int)Region.Location.Y, (int)Region.Width, (int)Region.Height), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, imageAttr);
                            }
                        }
                        else
                        {
                            // Without an amount the texture is drawn unblended, faded only by
                            // alpha/255.
                            ColorMatrix colorMatrix = new ColorMatrix { Matrix33 = (float)((float)alpha / 255f) };
                            using (ImageAttributes imageAttr = new ImageAttributes())
                            {
                                imageAttr.SetColorMatrix(colorMatrix);
                                G.DrawImage(bitmap, new Rectangle((int)Region.Location.X, (int)Region.Location.Y, (int)Region.Width, (int)Region.Height), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, imageAttr);
                            }
                        }
                        G.InterpolationMode = interpolationMode;
                    }
                }
                else
                {
                    // Without an enabled texture the region is filled with the slot colour, or
                    // else with a grey from the number. With neither, only the background shows.
                    if (m_textureSlot.Color is not null)
                    {
                        using (var b = new SolidBrush(Color.FromArgb(alpha, m_textureSlot.Color.Value.AsSystemColor())))
                        {
                            G.FillRectangle(b, Region);
                        }
                    }
                    else if(m_textureSlot.Number != null)
                    {
                        int val = (int)RhinoMath.Clamp(m_textureSlot.Number.Value * 255, 0, 255);
                        using (var b = new SolidBrush(Color.FromArgb(alpha, val, val, val)))
                        {
                            G.FillRectangle(b, Region);
                        }
                    }
                }
                // Shadows and borders :3
                int offset = (int)(20.0 * f2);
                // The shadow depth is 20 at full alpha and shrinks in proportion as alpha drops.
                GH_GraphicsUtil.ShadowRectangle(G, Region.ToRectangle(), 15, offset);
                using (Pen pen = new Pen(Color.FromArgb(alpha, Color.Black)))
                    G.DrawRectangle(pen, Region.X, Region.Y, Region.Width, Region.Height);
            }
        }
    }
}
