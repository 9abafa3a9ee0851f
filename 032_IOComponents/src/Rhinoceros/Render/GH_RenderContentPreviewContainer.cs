/*
 * Draws a Grasshopper canvas preview of a Rhino render material or texture built from model render
 * content. The constructor converts the content into a Rhino RenderContent tied to a document and
 * creates the PreviewAppearance that later preview renders use. Render draws the shared background
 * and then a cached bitmap. GetBitmap builds that bitmap lazily: textures go through a texture
 * simulation, and materials go through a full preview render with a quick preview as fallback. For
 * materials, a right-button drag runs MouseDown, MouseMove and MouseUp in turn to rotate the
 * appearance, and each move drops the cached bitmap so Render builds a new one.
 */
using System;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Rhino.Geometry;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Holds the converted render content, its preview appearance, its job signature and the last
    /// generated bitmap; Dispose releases all four.
    /// </summary>
    public class GH_RenderContentPreviewContainer : GH_PreviewContainer
    {
        /// <summary>
        /// True only between a right-button press inside the region on a material and the matching
        /// release; MouseMove ignores drags while it is false.
        /// </summary>
        private bool m_interactive;
        /// <summary>
        /// Press position mapped into -1..1 across the region, recorded by MouseDown as the origin
        /// of the drag.
        /// </summary>
        private double m_mX, m_mY;
        /// <summary>
        /// Appearance rotation at the moment of the press; each move adds the drag offset to these
        /// values rather than to the current rotation, so successive moves do not accumulate.
        /// </summary>
        private double m_aX, m_aY;

        /// <summary>
        /// Null when the constructor received content that is neither a material nor a texture;
        /// Render and the mouse handlers then do nothing.
        /// </summary>
        internal Rhino.Render.RenderContent m_render_content;
        private Rhino.Render.PreviewJobSignature m_previewJobSignature;
        private Rhino.Render.PreviewAppearance m_appearance;
        private Bitmap m_preview_bitmap;

        /// <summary>
        /// Materials get the supplied rotation applied to their appearance, while textures keep the
        /// appearance's default rotation. Content of any other type leaves every field null.
        /// </summary>
        public GH_RenderContentPreviewContainer(IGH_ActiveObject owner, Grasshopper.Rhinoceros.Render.ModelRenderContent content, Vector2d rotation) : base(owner)
        {
            if (content is Grasshopper.Rhinoceros.Render.ModelRenderMaterial renderMaterial)
            {
                m_render_content = renderMaterial.ToRenderMaterial(null);
                // Content without a document is attached to the active Rhino document before the
                // preview appearance is built from its native pointer.
                if (m_render_content.DocumentAssoc is null)
                    m_render_content.DocumentAssoc = Instances.ActiveRhinoDoc;
                m_appearance = new Rhino.Render.PreviewAppearance(m_render_content.CppPointer);
                m_appearance.SetRotationX(rotation.X);
                m_appearance.SetRotationY(rotation.Y);
                return;
            }
            else if (content is Grasshopper.Rhinoceros.Render.ModelRenderTexture modelRenderTexture)
            {
                m_render_content = modelRenderTexture.ToRenderTexture(null);
                if (m_render_content.DocumentAssoc is null)
                    m_render_content.DocumentAssoc = Instances.ActiveRhinoDoc;
                m_appearance = new Rhino.Render.PreviewAppearance(m_render_content.CppPointer);
                return;
            }
        }

        /// <summary>
        /// Textures of the HDR, bitmap or simple bitmap type keep the pixel aspect ratio of the
        /// image. Everything else becomes a square whose side is the larger box side, capped at the
        /// maximum width and raised to the minimum width, so a 120 x 80 box with width limits
        /// 50..300 gives 120 x 120. Only the width limits are consulted for squares.
        /// </summary>
        public override SizeF LayoutSize(RectangleF box, Size minSize, Size maxSize)
        {
            float width = box.Width, height = box.Height;
            if (RenderContent is Rhino.Render.RenderTexture renderTexture)
            {
                // Texture type
                Guid type_id = renderTexture.TypeId;
                if (type_id == Rhino.Render.ContentUuids.HDRTextureType ||
                    type_id == Rhino.Render.ContentUuids.BitmapTextureType ||
                    type_id == Rhino.Render.ContentUuids.SimpleBitmapTextureType)
                {
                    // HDR/Bitmaps can be weird, fix with aspect ratio.
                    (int width_px, int height_px, int depth) = renderTexture.PixelSize2.Value;
                    // Worked case: a 200 x 100 px bitmap gives aspectRatio 2, so a box 150 wide
                    // yields a height of 150 / 2 = 75. The longer image side follows the box and
                    // the other side is derived from the ratio.
                    float aspectRatio = (float) width_px / (float) height_px;
                    if(width_px > height_px)
                        height = width / aspectRatio;
                    else
                        width = height * aspectRatio;

                    // The four clamps run in order and each recomputes the other side from the
                    // ratio, so a later clamp wins; the maximum-height check can push width back
                    // below the minimum.
                    if (width < minSize.Width)
                    {
                        width = minSize.Width;
                        height = width / aspectRatio;
                    }
                    if (height < minSize.Height)
                    {
                        height = minSize.Height;
                        width = height * aspectRatio;
                    }
                    if (width > maxSize.Width)
                    {
                        width = (float)maxSize.Width;
                        height = width / aspectRatio;
                    }
                    if (height > maxSize.Height)
                    {
                        height = (float)maxSize.Height;
                        width = height * aspectRatio;
                    }
                }
                else
                {
                    // Squaremap all others
                    width = height = (float)Math.Max(Math.Min(Math.Max(box.Width, box.Height), (float)maxSize.Width), (float)minSize.Width);
                }
            }
            else
            {
                // Squaremap all others
                width = height = (float)Math.Max(Math.Min(Math.Max(box.Width, box.Height), (float)maxSize.Width), (float) minSize.Width);
            }
            return new SizeF(width, height);
        }

        /// <summary>
        /// Releases the bitmap, the render content, the job signature and the appearance, then
        /// nulls them so Render and the mouse handlers see no content afterwards.
        /// </summary>
        public override void Dispose()
        {
            m_preview_bitmap?.Dispose();
            m_render_content?.Dispose();
            m_previewJobSignature?.Dispose();
            m_appearance?.Dispose();
            m_preview_bitmap = null;
            m_render_content = null;
            m_previewJobSignature = null;
            m_appearance = null;
        }

        internal Rhino.Render.RenderContent RenderContent => m_render_content;

        /// <summary>
        /// Replacing the signature does not dispose the previous one; only Dispose releases the
        /// stored instance.
        /// </summary>
        internal Rhino.Render.PreviewJobSignature PreviewJobSignature
        {
            get => m_previewJobSignature;
            set
            {
                if (ReferenceEquals(m_previewJobSignature, value)) return;
                m_previewJobSignature = value;
            }
        }

        internal Rhino.Render.PreviewAppearance Appearance
        {
            get => m_appearance;
            set
            {
                if (ReferenceEquals(m_appearance, value)) return;
                m_appearance = value;
            }
        }

        /// <summary>
        /// Assigning a different bitmap disposes the one held before, so callers must not keep
        /// using the old instance. Assigning the same instance is a no-op, so a bitmap is not
        /// disposed while it is still held.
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

        /// <summary>
        /// Only a right-button press inside the region on a material starts a drag; textures and
        /// presses elsewhere are ignored.
        /// </summary>
        public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if (!ReferenceEquals(RenderContent, null))
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right)
                {
                    if (RenderContent is Rhino.Render.RenderTexture) return GH_ObjectResponse.Ignore;
                    if (RenderContent is Rhino.Render.RenderMaterial)
                    {
                        if (Region.Contains(e.CanvasLocation))
                        {
                            Interval d = new Interval(-1, 1);
                            Interval xI = new Interval(Region.X, Region.X + Region.Width);
                            Interval yI = new Interval(Region.Y, Region.Y + Region.Height);
                            // The interval mapping turns the canvas position into -1 at the left
                            // edge and +1 at the right. With Region.X 100 and width 200, x 150
                            // gives a normalized 0.25, which maps to -0.5.
                            m_mX = d.ParameterAt(xI.NormalizedParameterAt(e.CanvasX));
                            m_mY = d.ParameterAt(yI.NormalizedParameterAt(e.CanvasY));
                            m_aX = m_appearance.RotationX();
                            m_aY = m_appearance.RotationY();
                            // Capturing the mouse keeps move and release events coming to this
                            // container while the button stays down.
                            m_interactive = true;
                            return GH_ObjectResponse.Capture;
                        }
                    }
                }

            }
            return GH_ObjectResponse.Ignore;
        }
        public override GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if (!ReferenceEquals(RenderContent, null))
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right && m_interactive)
                {
                    if (RenderContent is Rhino.Render.RenderTexture) return GH_ObjectResponse.Ignore;
                    if (RenderContent is Rhino.Render.RenderMaterial)
                    {
                        Interval d = new Interval(-1, 1);
                        Interval xI = new Interval(Region.X, Region.X + Region.Width);
                        Interval yI = new Interval(Region.Y, Region.Y + Region.Height);
                        // The new rotation is the start rotation plus the distance moved in the
                        // -1..1 space. Pressing at -0.5 and moving to x 250, which maps to 0.5,
                        // sets rotation X to m_aX + 1.
                        m_appearance.SetRotationX((m_aX - (m_mX - d.ParameterAt(xI.NormalizedParameterAt(e.CanvasX)))));
                        m_appearance.SetRotationY(m_aY - ((m_mY - d.ParameterAt(yI.NormalizedParameterAt(e.CanvasY)))));
                        // Clearing the bitmap disposes it and makes the next Render call GetBitmap
                        // with the new rotation; expiring the owner's preview triggers that
                        // redraw.
                        PreviewBitmap = null;
                        m_owner.ExpirePreview(false);

                        return GH_ObjectResponse.Handled;
                    }
                }

            }
            return GH_ObjectResponse.Ignore;
        }
        /// <summary>
        /// Ends a drag only when one is in progress, releasing the capture taken in MouseDown.
        /// </summary>
        public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if (!ReferenceEquals(RenderContent, null))
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right && m_interactive)
                {
                    m_interactive = false;
                    return GH_ObjectResponse.Release;
                }
            }

            return GH_ObjectResponse.Ignore;
        }

        /// <summary>
        /// Content that is neither a material nor a texture gets a centred warning icon over the
        /// background instead of an image.
        /// </summary>
        public override void Render(Graphics G, int alpha)
        {
            if (ReferenceEquals(RenderContent, null)) return;

            Render_Background(G, Region, alpha);

            if (RenderContent is Rhino.Render.RenderMaterial || RenderContent is Rhino.Render.RenderTexture)
            {
                Internal_Render_Content(G, alpha);
            }
            else if (!ReferenceEquals(RenderContent, null))
                Internal_Render_InvalidIcon(G);

        }

        /// <summary>
        /// Builds and caches a preview of the given size, then returns the cached bitmap. If
        /// generation fails, the cache is left unchanged, which is null when called from
        /// Internal_Render_Content.
        /// </summary>
        private Bitmap GetBitmap(int width, int height)
        {
            if (RenderContent is Rhino.Render.RenderTexture texture)
            {
                var bitmap = new Bitmap(width, height);
                // The simulation fills the bitmap passed by reference; a bitmap that fails is
                // disposed rather than cached.
                if (texture.GenerateTextureSimulation(ref bitmap))
                    PreviewBitmap = bitmap;
                else
                    bitmap.Dispose();
            }
            else if (RenderContent is Rhino.Render.RenderMaterial material)
            {
                // A new signature built from the size, the material's render hash and the owner's
                // instance id is stored for this preview job.
                m_previewJobSignature = new Rhino.Render.PreviewJobSignature(width, height, material.RenderHash, m_owner.InstanceGuid);

                var result = Rhino.Render.Utilities.PreviewRenderResult.Fail;
                // Full preview render through a linear workflow with the current appearance;
                // success is reported through result, which starts at Fail.
                var bitmap = Rhino.Render.RenderContent.GenerateRenderContentPreview(new Rhino.Render.LinearWorkflow(), material, width, height, true, m_previewJobSignature, m_appearance, ref result);

                if (result == Rhino.Render.Utilities.PreviewRenderResult.Success)
                {
                    PreviewBitmap = bitmap;
                }
                else
                {
                    // Fallback: a synchronous scene server carries the appearance's rotation,
                    // rotation type and scale into the quick preview, and it is disposed when this
                    // block ends.
                    var sceneServerData = new Rhino.Render.SceneServerData(m_appearance, Rhino.Render.SceneServerDataUsage.Synchronous);
                    using var sceneServer = material.NewPreviewSceneServer(sceneServerData);
                    if(!(sceneServer is null))
                    {
                        double xMouse = m_appearance.RotationX();
                        double yMouse = m_appearance.RotationY();
                        sceneServer.ApplyRotation(xMouse, yMouse, m_appearance.RotationType());
                        sceneServer.SetSceneScale(m_appearance.Scale);
                    }
                
                    var commandResult = Rhino.Commands.Result.Nothing;
                    // The quick preview runs even when no scene server was created; only a Success
                    // result replaces the cached bitmap.
                    bitmap = Rhino.Render.RenderContent.GenerateQuickContentPreview(material, width, height, sceneServer, true, 1, ref commandResult);
                    if (commandResult == Rhino.Commands.Result.Success)
                    {
                        PreviewBitmap = bitmap;
                    }
                }
            }
            return PreviewBitmap;
        }

        /// <summary>
        /// Shared with GH_TextureSlotPreviewContainer. Alpha runs from 0 to 255 and is scaled to
        /// 0..1, so the shadow depth is 40 at full opacity and 20 at alpha 128 (40 * 128 / 255 =
        /// 20.08, truncated).
        /// </summary>
        internal static void Render_Background(Graphics G, RectangleF region, int alpha)
        {
            double f2 = 0.00392156862745098 * alpha;
            GH_GraphicsUtil.ShadowRectangle(G, region.ToRectangle(), 15, (int)(40.0 * f2));
            using (Pen pen = new Pen(Color.FromArgb(alpha, Color.Black)))
                G.DrawRectangle(pen, region.X, region.Y, region.Width, region.Height);
        }

        /// <summary>
        /// Requires the owner to be a Component_RenderContentPreview. The square bitmap, whose side
        /// is twice MaxBitmapSize, is stretched into the region and faded by alpha. A shallower
        /// shadow and a border are then drawn over it.
        /// </summary>
        private void Internal_Render_Content(Graphics G, int alpha)
        {
            if (ReferenceEquals(RenderContent, null)) return;
            

            double f2 = 0.00392156862745098 * alpha;
            int maxBitmapSize = (m_owner as Component_RenderContentPreview).MaxBitmapSize * 2;
            // A cached bitmap is reused; a new one is generated only when none exists.
            Bitmap bitmap = PreviewBitmap ?? GetBitmap(maxBitmapSize, maxBitmapSize);
            if (bitmap != null)
            {
                InterpolationMode interpolationMode = G.InterpolationMode;
                G.InterpolationMode = InterpolationMode.HighQualityBicubic;
                // Scaling only the alpha entry of the matrix fades the image by alpha/255 and
                // leaves its colours untouched.
                ColorMatrix colorMatrix = new ColorMatrix { Matrix33 = (float)((float)alpha / 255f) };
                using (ImageAttributes imageAttr = new ImageAttributes())
                {
                    imageAttr.SetColorMatrix(colorMatrix);
                    G.DrawImage(bitmap, new Rectangle((int)Region.Location.X, (int)Region.Location.Y, (int)Region.Width, (int)Region.Height), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, imageAttr);
                }
                // Restores the caller's interpolation mode so later canvas drawing is unaffected.
                G.InterpolationMode = interpolationMode;
            }
            
            // The inner shadow depth is half the background one: 20 at full alpha.
            int offset = (int)(20.0 * f2);
            GH_GraphicsUtil.ShadowRectangle(G, Region.ToRectangle(), 15, offset);
            using (Pen pen = new Pen(Color.FromArgb(alpha, Color.Black)))
                G.DrawRectangle(pen, Region.X, Region.Y, Region.Width, Region.Height);
        }

        /// <summary>
        /// Centres the warning icon by subtracting half its size from the region's midpoint.
        /// </summary>
        private void Internal_Render_InvalidIcon(Graphics g)
        {
            var image = Grasshopper.My.Resources.Res_SignalIcons.Warning_40x40;
            g.DrawImage(image, Convert.ToInt32(Region.X + 0.5 * Region.Width - 0.5 * image.Width), Convert.ToInt32(Region.Y + 0.5 * Region.Height - 0.5 * image.Height), image.Width, image.Height);
        }
    }
}
