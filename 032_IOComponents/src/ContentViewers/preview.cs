/*
 * Shows a single piece of Grasshopper data as a small graphical preview inside a canvas parameter,
 * and also publishes that preview to the remote control panel. ContentViewer collects its input,
 * and OnVolatileDataCollected walks the tree until the first non-null item picks a preview
 * container, through CreateContainer or the geometry branch. The Container property is the one
 * place where containers are swapped: the old one is disabled, detached and disposed before the
 * new one is attached to the active canvas and enabled. Document events and locking only attach or
 * detach the current container. The remote panel item caches a bitmap of the rendered content
 * until ExpireDisplay clears it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Policy;
using System.Windows.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI.Canvas.Interaction;
using Grasshopper.GUI.RemotePanel;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Expressions;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Render;
using static Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle;
using ViewportInfo = Rhino.DocObjects.ViewportInfo;
using CoordinateSystem = Rhino.DocObjects.CoordinateSystem;

namespace IOComponents.ContentViewers
{
	/// <summary>
	/// Previews an annotation style by drawing the bitmap made from its dimension-style conversion
	/// on a white background; the path is shown as the message.
	/// </summary>
	public class GH_AnnotationStylePreviewContainer : GH_PreviewContainer
    {
        private readonly ModelAnnotationStyle m_style;
        public GH_AnnotationStylePreviewContainer(IGH_ActiveObject owner, ModelAnnotationStyle style)
          : base(owner)
        {
            m_style = style;
        }

        #region Management
        /// <summary>
        /// Cached preview bitmap, created lazily on the first successful GetPreviewImage call and
        /// released in Dispose.
        /// </summary>
        private Image m_image;
        /// <summary>
        /// Set once a bitmap attempt returned null, so later renders stop retrying a style that
        /// cannot be drawn.
        /// </summary>
        private bool m_failed;
        public override void Dispose()
        {
            if (m_image != null)
                m_image.Dispose();
            m_image = null;
            base.Dispose();
        }
        /// <summary>
        /// Builds the bitmap only once, so the requested size is used only on the first successful
        /// call; later calls return the cached image whatever size they ask for. Returns null for
        /// an invalid style or after a failed attempt.
        /// </summary>
        private Image GetPreviewImage(Size size)
        {
            if (m_image == null && m_style.IsValid && m_failed == false)
            {
                // The previous PreviewLocked value is saved so the finally block can restore it
                // even if the conversion or bitmap creation throws.
                bool lockPreview = GH_Document.PreviewLocked;
                try
                {
                    GH_Document.PreviewLocked = true;
                    using (var style = m_style.ToDimensionStyle(null))
                    {
                        m_image = style.CreatePreviewBitmap(size.Width, size.Height, true);
                    }
                }
                finally
                {
                    GH_Document.PreviewLocked = lockPreview;
                }
                m_failed = m_image == null;
            }
            return m_image;
        }
        #endregion

        #region Rendering
        public override string Message
        {
            get
            {
                return m_style.Path;
            }
        }
        public override bool Render(Graphics graphics, RectangleF region, int alpha)
        {
			// Asks for twice the owner's MaxBitmapSize, so 256 gives a 512 by 512 bitmap, which
			// RenderCenteredImage then fits into the region.
			int d = (Owner as ContentViewer).MaxBitmapSize * 2;
			Image image = this.GetPreviewImage(new Size(d, d));
			if (image != null) {
				RenderSolidBackground(graphics, region, alpha, Color.White);
				RenderCenteredImage(graphics, region, alpha, image);
				return true;
			}
			// Returning false tells the caller that nothing was drawn for this style.
			return false;
        }
        #endregion
    }
    /// <summary>
    /// Shows a boolean as a green or red tile with a tick or cross, or the words True or False,
    /// drawn in white.
    /// </summary>
    public class GH_BooleanPreviewContainer : GH_PreviewContainer
    {
        private readonly bool m_bool;
        public GH_BooleanPreviewContainer(IGH_ActiveObject owner, bool boolean)
          : base(owner)
        {
            m_bool = boolean;
        }

        #region Rendering
        public override string Message
        {
            get
            {
                return GH_Format.FormatBoolean(m_bool);
            }
        }
        public override bool Render(Graphics G, RectangleF region, int alpha)
        {
            // Both fill colours use the caller's alpha, so the tile fades with the rest of the
            // preview.
            var color = m_bool
              ? Color.FromArgb(alpha, 0, 187, 0)
              : Color.FromArgb(alpha, 255, 55, 55);
            using (var backgroundBrush = new SolidBrush(color))
                G.FillRectangle(backgroundBrush, region);

            float minFontSizePx = 11;
            float maxFontSizePx = 18;
            // Font size is a tenth of the region width clamped to 11..18 px: width 150 gives 15,
            // width 60 gives 11, width 300 gives 18.
            float fontSizePx = (float)Math.Min(Math.Max(region.Size.Width / 10, minFontSizePx), maxFontSizePx);
            

            using (Font font = GH_FontServer.NewFont(GH_FontServer.StandardBold, fontSizePx))
            {
                string displayString = string.Empty;
                // If either side is under 80 px the single glyph is used, because the full word
                // would not fit.
                if (region.Width < 80 || region.Height < 80)
                    displayString = m_bool ? "✔" : "✖";
                else
                    displayString = m_bool ? "True" : "False";

                // The first matrix element is the horizontal scale, so crisp hinting is used only
                // at 1:1 zoom and smooth text at any other scale.
                if (G.Transform.Elements[0] == 1)
                    G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
                else
                    G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;

                using (var foreBrush = new SolidBrush(Color.FromArgb(alpha, Color.White)))
                {
                    G.DrawString(displayString, font, foreBrush, region, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));
                }
            }
            return true;
        }
        #endregion
    }
    /// <summary>
    /// Shows a colour swatch over a checker pattern, so that transparent colours stay visible.
    /// </summary>
    public class GH_ColorPreviewContainer : GH_PreviewContainer
    {
        private readonly GH_Colour m_color;
        public GH_ColorPreviewContainer(IGH_ActiveObject owner, GH_Colour color)
          : base(owner)
        {
            m_color = color;
        }

        #region Rendering
        public override string Message
        {
            get { return GH_Format.FormatColour(m_color); }
        }
        public override bool Render(Graphics graphics, RectangleF region, int alpha)
        {
            GH_PreviewContainer.RenderCheckerBackground(graphics, region, alpha);

            // The colour's own alpha is scaled by the fade factor: colour alpha 200 with alpha 128
            // gives round(200 × 0.502) = 100.
            float a = alpha / 255f;
            using (SolidBrush brush = new SolidBrush(Color.FromArgb((int)Math.Round(m_color.Value.A * a), m_color.Value)))
                graphics.FillRectangle(brush, region);

            return true;
        }
        #endregion
    }
    /// <summary>
    /// Parameter that accepts any goo and shows the first non-null value it collects in a preview
    /// container, and can publish itself to the remote control panel.
    /// </summary>
    public class ContentViewer : GH_Param<IGH_Goo>, IRcpAwareObject
    {
        #region Container Management

        /// <summary>
        /// Remote-panel item that mirrors the viewer's preview. It draws a hatch while the viewer
        /// is locked, and otherwise a cached bitmap overlaid with the nickname and message.
        /// </summary>
        private class RcpContentViewer : RcpDocumentObjectItem<ContentViewer>
        {
            public RcpContentViewer(ContentViewer owner) : base(owner) { }

            /// <summary>
            /// Clearing the owner's reference makes PublishRcpItem build a fresh item the next time
            /// the panel asks for one.
            /// </summary>
            public override void OnDelete()
            {
                base.OnDelete();
                Owner.RcpItem = null;
            }

            private Bitmap Cache;
            /// <summary>
            /// Disposing through the using statement releases the old bitmap, null included, so the
            /// next Render rebuilds the cache at the current size.
            /// </summary>
            public void ExpireDisplay()
            {
                using (Cache) Cache = null;
            }

            /// <summary>
            /// Keeps a 3:1 width-to-height aspect for the panel item.
            /// </summary>
            public override int DesiredHeight => Bounds.Width / 3;
            public override void Render(Graphics graphics)
            {
                if (Owner.Locked)
                {
                    using (var brush = new HatchBrush(HatchStyle.DarkDownwardDiagonal, NormalEdge, NormalFill))
                        graphics.FillRectangle(brush, ClientBounds);
                }

                else
                {
                    if (Cache == null)
                    {
                        // The cache is sized to the client bounds when it is built, and a later
                        // size change takes effect only after ExpireDisplay.
                        Cache = new Bitmap(ClientBounds.Width, ClientBounds.Height);
                        Cache.SetResolution(96, 96);
                        using (var subgraph = Graphics.FromImage(Cache))
                        {
                            var region = new RectangleF(0, 0, ClientBounds.Width, ClientBounds.Height);
                            using (var fnbr = new SolidBrush(NormalFill))
                                subgraph.FillRectangle(fnbr, region);
                            // The viewer's attributes render the same content as on the canvas, at
                            // full opacity, into the offscreen bitmap.
                            Owner?.Attributes?.RenderContent(subgraph, region, 255);
                        }
                    }

                    GH_GraphicsUtil.RenderCenteredImage(graphics, ClientBounds, 255, Cache);
                }

                using (var brush = new SolidBrush(NormalEdge))
                {
                    var textbounds = TextBounds;
                    if (!string.IsNullOrEmpty(Owner.NickName))
                    {
                        var format = GH_TextRenderingConstants.StringFormat(StringAlignment.Near, StringAlignment.Near);
                        // The nickname is measured first so a translucent backing strip, padded 10
                        // UI units on each side, can be drawn behind the top-left text.
                        var s = graphics.MeasureString(Owner.NickName, GH_FontServer.StandardBold, textbounds.Size, format);
                        using (var backg = new SolidBrush(Color.FromArgb(200, NormalFill)))
                        {
                            var frame = new RectangleF(
                              textbounds.X - Global_Proc.UiAdjust(10),
                              textbounds.Y,
                              s.Width + Global_Proc.UiAdjust(20),
                              s.Height);
                            graphics.FillRectangle(backg, frame);
                        }
                        graphics.DrawString(Owner.NickName, GH_FontServer.StandardBold, brush, textbounds, format);
                    }

                    if (!string.IsNullOrEmpty(Owner.Message))
                    {
                        var format = GH_TextRenderingConstants.StringFormat(StringAlignment.Far, StringAlignment.Far);
                        // The message is anchored at the bottom-right corner, so its backing
                        // rectangle is placed using the measured size from that corner.
                        var s = graphics.MeasureString(Owner.Message, GH_FontServer.Standard, textbounds.Size, format);
                        using (var backg = new SolidBrush(Color.FromArgb(200, NormalFill)))
                        {
                            var frame = new RectangleF(
                              textbounds.X + textbounds.Width - s.Width,
                              textbounds.Y + textbounds.Height - s.Height,
                              s.Width,
                              s.Height);

                            graphics.FillRectangle(backg, frame);
                        }
                        graphics.DrawString(Owner.Message, GH_FontServer.Standard, brush, textbounds, format);
                    }
                }

                using (var pen = new Pen(RhinoColour(Rhino.ApplicationSettings.PaintColor.NormalBorder), 2f))
                    graphics.DrawRectangle(pen, ClientBounds);
            }
        }
        private RcpContentViewer RcpItem { get; set; }
        /// <summary>
        /// The panel item is created lazily on first publish and reused until OnDelete clears it.
        /// </summary>
        IRcpItem IRcpAwareObject.PublishRcpItem() => RcpItem ?? (RcpItem = new RcpContentViewer(this));

        /// <summary>
        /// Drops the remote-panel bitmap and asks for a redraw, but only when the active canvas is
        /// showing this viewer's document.
        /// </summary>
        public void ExpireContentDisplay()
        {
            RcpItem?.ExpireDisplay();

            // Trigger canvas regen at low priority
            if (Instances.ActiveCanvas.Document == OnPingDocument())
                Instances.ActiveCanvas.ScheduleRegen(5);
        }

        #endregion

        public override Guid ComponentGuid => new Guid("{cb8a2956-f62c-47d7-8fc2-046f58a54c18}");

        protected override Bitmap Icon => Properties.Resources.ContentViewer_24x24;
        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <summary>
        /// View rotation handed to render-content previews. ClearData copies it back from the
        /// current render preview so a rebuilt container keeps the user's rotation.
        /// </summary>
        internal Vector2d Rotation = new Vector2d(0.5, 0.5);
		
        internal Guid DisplayModeId = DisplayModeDescription.ShadedId;
        /// <summary>
        /// Camera state reused for geometry previews. It is created on first geometry input and
        /// disposed when the viewer leaves its document.
        /// </summary>
        internal ViewportInfo ModelProjection;
        internal bool DrawGrid = false;

        public ContentViewer() : base(new GH_InstanceDescription("Content Viewer", "Viewer", "A graphical viewer for content.", "Params", "Util"))
        {
            // Optional so an unconnected viewer does not raise a missing-input warning; with no
            // sources OnVolatileDataCollected shows the model preview instead.
            Optional = true;
            // One shared empty container that the Container setter never disposes, so it can be
            // assigned again on every solution.
            EmptyContainer = new GH_EmptyPreviewContainer(this);
        }

        #region Code Management

        /// <summary>
        /// No default instance is created, since the parameter holds arbitrary goo.
        /// </summary>
        protected override IGH_Goo InstantiateT() => null;

        public override void CreateAttributes() => m_attributes = new ContentViewerAttributes(this);

        private ContentViewerAttributes Attributes => m_attributes as ContentViewerAttributes;

		public int MaxBitmapSize => 256;

		#endregion

		#region Content Management

		private readonly GH_PreviewContainer EmptyContainer;
        private GH_PreviewContainer m_container;
        private string _Message;
        /// <summary>
        /// The geometry type name set during collection takes precedence over the container's own
        /// message.
        /// </summary>
        public string Message => _Message ?? Container?.Message;

        public override bool Locked
        {
            get => base.Locked;
            set
            {
                // Skipping unchanged values avoids detaching and reattaching the container when
                // the lock state is set to what it already is.
                if (Locked == value) return;
                base.Locked = value;

                if (value) DisableContainer();
                else EnableContainer();
            }
        }

        public override void AddedToDocument(GH_Document document)
        {
            base.AddedToDocument(document);
            EnableContainer(document);

        }
        /// <summary>
        /// Detaches before the base removal, then disposes the attributes and the cached camera,
        /// because both are owned only by this viewer.
        /// </summary>
        public override void RemovedFromDocument(GH_Document document)
        {
            DisableContainer();
            base.RemovedFromDocument(document);
            (m_attributes as IDisposable).Dispose();
            ModelProjection?.Dispose();
            ModelProjection = null;
        }
        public override void MovedBetweenDocuments(GH_Document oldDocument, GH_Document newDocument)
        {
            DisableContainer();
            base.MovedBetweenDocuments(oldDocument, newDocument);
            EnableContainer(newDocument);
        }

        /// <summary>
        /// Unloaded releases the container entirely, while Close and Lock only detach it so that
        /// Open or Unlock can attach the same container again.
        /// </summary>
        public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
        {
            switch (context)
            {
                case GH_DocumentContext.Loaded:
                case GH_DocumentContext.Open:
                case GH_DocumentContext.Unlock:
                    EnableContainer(document);
                    break;

                case GH_DocumentContext.Unloaded:
                    DisableContainer();
                    Container?.Dispose();
                    Container = null;
                    break;

                case GH_DocumentContext.Close:
                case GH_DocumentContext.Lock:
                    DisableContainer();
                    break;
            }
        }

        /// <summary>
        /// The order matters: the old container is disabled and detached before disposal, and
        /// layout is expired before the swap and redone after, so the attributes measure the new
        /// content.
        /// </summary>
        internal GH_PreviewContainer Container
        {
            get => m_container;
            set
            {
                if (ReferenceEquals(value, m_container)) return;

                m_container?.Disable();
                m_container?.Detach();
                if (!ReferenceEquals(m_container, EmptyContainer))
                    m_container?.Dispose();

                Attributes.ExpireLayout();
                m_container = value;
                m_container?.Attach(Instances.ActiveCanvas);
                m_container?.Enable();
                Attributes.PerformLayout();
            }
        }

        /// <summary>
        /// Attaches only to the active canvas, and only when that canvas shows the given document;
        /// a null document accepts whatever canvas is active.
        /// </summary>
        protected void EnableContainer(GH_Document document = null)
        {
            if (Locked)
                return;
            var canvas = Instances.ActiveCanvas;
            if (canvas != null && (document == null || canvas.Document == document))
            {
                m_container?.Attach(canvas);
                m_container?.Enable();
            }
        }

        protected void DisableContainer()
        {
            m_container?.Disable();
            m_container?.Detach();
        }

        #endregion

        #region Volatile Data Management

        public override void ClearData()
        {
            base.ClearData();
            _Message = null;

            // The rotation is read before the container is cleared, because clearing disposes the
            // render preview.
            if (Container is GH_RenderContentPreviewContainer render_container && render_container.PreviewAppearance is Rhino.Render.PreviewAppearance render_app)
                Rotation = new Vector2d(render_app.RotationX(), render_app.RotationY());

            RcpItem?.ExpireDisplay();
            Container = null;
        }
        /// <summary>
        /// A null item sets the null container and moves on, so the first non-null item decides the
        /// preview. If every item is null the null container remains; if there are no items the
        /// empty container remains.
        /// </summary>
        protected override void OnVolatileDataCollected()
        {
            if (SourceCount == 0)
            {
                Container = new GH_ModelPreviewContainer(this, true);
                return;
            }

            try
            {
                Container = EmptyContainer;
                foreach (var branch in m_data.Branches)
                {
                    for (int i = 0; i < branch.Count; ++i)
                    {
                        var goo = branch[i];
                        if (goo == null)
                        {
                            Container = new GH_NullPreviewContainer(this);
                            continue;
                        }

                        // A null result means no specific preview exists for this type, so the
                        // geometry and default fallbacks below are tried.
                        Container = CreateContainer(goo);
                        if (Container != null)
                            return;

                        // Model objects are unwrapped to their geometry so they can be previewed
                        // as geometry.
                        if (goo is ModelObject model)
                            goo = model.Geometry;
                        if (goo is IGH_GeometricGoo iggeo)
                        {
                            _Message = iggeo.TypeName;
                            Container = new GH_ModelPreviewContainer(this, false);

                            if (ModelProjection == null)
                                ModelProjection = new ViewportInfo();

                            // A copy of the stored camera is fitted, which leaves ModelProjection
                            // itself unchanged.
                            using (var view = new ViewportInfo(ModelProjection))
                            {
                                var w2c = view.GetXform(CoordinateSystem.World, CoordinateSystem.Camera);
                                var c2w = view.GetXform(CoordinateSystem.Camera, CoordinateSystem.World);

                                // The box is taken in camera coordinates so that it is aligned
                                // with the view, and DollyExtents adds a 1.1 margin around it.
                                var bounds = iggeo.GetBoundingBox(w2c);
                                view.DollyExtents(bounds, 1.1);
                                (Container as GH_ModelPreviewContainer).Viewport.SetViewProjection(view, false);

                                // The box is moved back to world space so its centre can be used
                                // as the camera target.
                                bounds.Transform(c2w);
                                (Container as GH_ModelPreviewContainer).Viewport.SetCameraTarget(bounds.Center, false);

                                Attributes.Invalidate();
                            }
                            return;
                        }

                        Container = new GH_DefaultPreviewContainer(this, goo);
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                // Any failure while building a container is reported on the component instead of
                // being thrown.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message);
            }
        }

        /// <summary>
        /// Maps a goo to its dedicated preview, or returns null. Text is first tried as an
        /// expression, then as a colour, then as an existing file, and only then shown as plain
        /// text.
        /// </summary>
        private GH_PreviewContainer CreateContainer(IGH_Goo goo)
        {
            switch (goo)
            {
                case GH_String gh_string:
                    {
                        GH_Colour color = null;
                        // When the text parses to a known variant, the converted goo falls through
                        // to the type switch below, which picks its preview.
                        var variant = GH_Convert.ParseExpression(gh_string.Value, false);
                        if (variant != null && variant.Type != GH_VariantType.unknown)
                        {
                            goo = variant.ToGoo();
                        }
                        else if (GH_Convert.ToGHColour_Secondary(gh_string, ref color) && color.Value.IsNamedColor == color.Value.IsKnownColor)
                        {
                            goo = color;
                        }
                        else if (GH_FilePathUtils.IsFullyQualifiedPath(gh_string.Value) && File.Exists(gh_string.Value))
                        {
                            return new GH_FilePreviewContainer(this, new FileInfo(gh_string.Value));
                        }
                        else
                        {
                            return new GH_TextPreviewContainer(this, gh_string.Value);
                        }
                        // Only the expression and colour branches reach here, with goo replaced by
                        // the converted value.
                        break;
                    }
            }

            // The switch tries each case in order and returns the first match, so GH_Integer and
            // GH_Number both lead to the number preview.
            switch (goo)
            {
                case GH_Boolean gh_bool:
                    return new GH_BooleanPreviewContainer(this, gh_bool.Value);

                case GH_Integer gh_int:
                    return new GH_NumberPreviewContainer(this, gh_int.Value);

                case GH_Number gh_number:
                    return new GH_NumberPreviewContainer(this, gh_number.Value);

                case GH_Interval gh_int:
                    return new GH_Interval1DPreviewContainer(this, gh_int.Value);

                case GH_Interval2D gh_int2:
                    return new GH_Interval2DPreviewContainer(this, gh_int2.Value);

                case GH_Point gh_point:
                    return new GH_PointPreviewContainer(this, gh_point.Value);

                case GH_Vector gh_vector:
                    return new GH_VectorPreviewContainer(this, gh_vector.Value);

                case GH_Colour gh_color:
                    return new GH_ColorPreviewContainer(this, gh_color);

                case ModelFont gh_font:
                    return new GH_FontPreviewContainer(this, gh_font);

                case ModelRenderContent gh_rdrcontent:
                    return new GH_RenderContentPreviewContainer(this, gh_rdrcontent, Rotation);

                case ModelTextureSlot gh_texture:
                    return new GH_TextureSlotPreviewContainer(this, gh_texture);

				case ModelLayer gh_layer:
					return new GH_LayerPreviewContainer(this, gh_layer);

				case ModelLinetype gh_linetype:
					return new GH_LinetypePreviewContainer(this, gh_linetype);

				case ModelHatchPattern gh_pattern:
					return new GH_HatchPatternPreviewContainer(this, gh_pattern);

				case ModelAnnotationStyle gh_style:
					return new GH_AnnotationStylePreviewContainer(this, gh_style);

				case ModelView gh_mview:
					return new GH_ModelViewPreviewContainer(this, gh_mview);

				case ModelViewport gh_viewport:
					return new GH_ViewportPreviewContainer(this, gh_viewport);
			}

			return null;
        }

        #endregion

        #region Menu option code

        /// <summary>
        /// Container-specific menu items are offered only while the viewer is unlocked, because a
        /// locked viewer has its container detached.
        /// </summary>
        public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
        {
            Menu_AppendWireDisplay(menu);
            Menu_AppendDisconnectWires(menu);

            if (!Locked)
                Container?.AppendMenuItems(menu);
        }
		#endregion

	}
}
