/*
 * Draws a Grasshopper parameter as a capsule with a rounded left side and a rounded point at
 * mid-height on the right, and hit-tests it against that same outline. Layout sizes an icon box
 * and a name box from the nickname width and combines them into Bounds. ToHookShape builds the
 * outline from Bounds, and point picking, box picking and rendering all reuse it, so the clickable
 * area matches what is drawn. A left double-click opens the owner's prompt editor, and the tooltip
 * shows name, description, At Least, At Most and prompt.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Attributes;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;

namespace IOComponents.Contextual
{
	public sealed class ContextualParameterAttributes<T> : GH_Attributes<ContextualParameter<T>>
		where T : class, IGH_Goo
	{
		public ContextualParameterAttributes(ContextualParameter<T> owner) : base(owner)
		{
		}

		public override bool HasInputGrip
		{
			get
			{
				return true;
			}
		}

		public override bool HasOutputGrip
		{
			get
			{
				return true;
			}
		}

		public override bool AllowMessageBalloon
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Set by Layout and read by Render to centre the nickname and place the icon, so Render
		/// relies on Layout having run first.
		/// </summary>
		private RectangleF _nameBounds = RectangleF.Empty;
		private RectangleF _iconBounds = RectangleF.Empty;

		protected override void Layout()
		{
			// Snaps the pivot to integer coordinates so both boxes below start on whole units.
			Pivot = GH_Convert.ToPoint(Pivot);

			// Nickname width plus 10 padding, with a floor of 75: a 40-unit name gives 50, raised
			// to 75; a 100-unit name gives 110.
			int name_pixels = GH_FontServer.StringWidth(base.Owner.NickName, GH_FontServer.StandardAdjusted) + 10;
			name_pixels = Math.Max(name_pixels, 75);

			// The icon box lies 24 units to the left of the pivot, so the capsule extends on both
			// sides of the pivot.
			this._iconBounds = new RectangleF((float)Pivot.X - 24f, (float)Pivot.Y, 24f, 24f);
			this._nameBounds = new RectangleF((float)Pivot.X, (float)Pivot.Y, (float)name_pixels, (float)24);
			// Example: pivot (100,50) and name width 75 give an icon box at 76..100 and a name box
			// at 100..175; the union is (76,50,99,24), inflating gives (75,49,101,26), and the
			// extra 12 makes the width 113 to leave room for the pointed right end.
			RectangleF bounds = RectangleF.Union(this._nameBounds, this._iconBounds);
			bounds.Inflate(1f, 1f);
			bounds.Width += (float)12;
			base.Bounds = bounds;
			// Nudged only after Bounds is set, so the offset moves the drawn icon without changing
			// the capsule size.
			this._iconBounds.Offset(1.5f, 0.5f);
		}

		public override bool IsPickRegion(PointF point)
		{
			// Cheap rectangle rejection before the outline path is built.
			if (!Bounds.Contains(point))
			{
				return false;
			}

			using (var path = ToHookShape(Bounds, 3))
			{
				return path.IsVisible(point);
			}
		}

		public override bool IsPickRegion(RectangleF box, GH_PickBox method)
		{
			switch (method)
			{
				case GH_PickBox.Window:
					// Window selection needs the whole capsule inside the box.
					return box.Contains(Bounds);
				case GH_PickBox.Crossing:
					// Full containment and no overlap are both decided from rectangles; only
					// partial overlap falls through to the exact outline test.
					if (box.Contains(Bounds) == true)
					{
						return true;
					}
					else if (box.IntersectsWith(Bounds) == false)
					{
						return false;
					}

					using (var path = ToHookShape(Bounds, 3))
					{
						return SolvePathBoxPick(path, box);
					}
			}

			return false;
		}

		/// <summary>
		/// Created lazily on first use and shared by every instance; it only supplies the Graphics
		/// context that Region.IsEmpty needs.
		/// </summary>
		private static Graphics m_graphics = null;
		static bool SolvePathBoxPick(GraphicsPath path, RectangleF box)
		{
			if (path == null)
			{
				return false;
			}

			using (var region = new Region(path))
			{
				// A non-empty intersection means the box touches the drawn outline, not just a
				// corner of the bounding rectangle outside it.
				region.Intersect(box);
				if (m_graphics == null)
				{
					m_graphics = Graphics.FromImage(
						new Bitmap(5, 5, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
					);
				}

				return !region.IsEmpty(m_graphics);
			}
		}

		/// <summary>
		/// h is half the height, so the right tip arc is centred on mid-height; r1t, r2t and r2sqr
		/// are fixed fractions of the radius used to place arc endpoints. The caller owns and
		/// disposes the returned path.
		/// </summary>
		private static GraphicsPath ToHookShape(RectangleF rec, float radius)
		{
			float h = rec.Height / 2;
			float r = radius;

			float r1t = r * 0.41421f;
			float r2t = r * 0.29289f;
			float r2sqr = r * 0.70711f;

			float xl = rec.X;
			float xl0 = xl + r;
			float xr = rec.Right - h - r1t;
			float xr2 = rec.Right - h + r2t;
			float xr1 = rec.Right - r2sqr;

			float yt = rec.Y;
			float yt0 = yt + r2t;
			float yt1 = yt + r;
			float ym1 = yt + h - r2sqr;
			float ym2 = yt + h + r2sqr;

			float yb = rec.Bottom - r;
			float yb0 = rec.Bottom - r2t;
			float yb1 = rec.Bottom;

			GraphicsPath path = new GraphicsPath();
			GH_GraphicsUtil.AppendArc(new PointF(xl, yt1), new PointF(xl0, yt), new SizeF(0f, -1f), path);
			GH_GraphicsUtil.AppendArc(new PointF(xr, yt), new PointF(xr2, yt0), new SizeF(1f, 0f), path);
			GH_GraphicsUtil.AppendArc(new PointF(xr1, ym1), new PointF(xr1, ym2), new SizeF(1f, 1f), path);
			GH_GraphicsUtil.AppendArc(new PointF(xr2, yb0), new PointF(xr, yb1), new SizeF(-1f, 1f), path);
			GH_GraphicsUtil.AppendArc(new PointF(xl0, yb1), new PointF(xl, yb), new SizeF(-1f, 0f), path);
			// Closing the figure adds the straight left edge from the bottom-left arc back to the
			// top-left arc.
			path.CloseFigure();

			return path;
		}

		public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
		{
			if (e.Button == MouseButtons.Left)
			{
				// Only the left button opens the prompt editor; other buttons get the default
				// handling.
				this.Owner.EditPromptDialog();
				return GH_ObjectResponse.Handled;
			}
			else
			{
				return base.RespondToMouseDoubleClick(sender, e);
			}
		}

		protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
		{
			switch (channel)
			{
				case GH_CanvasChannel.Wires:
					this.RenderIncomingWires(canvas.Painter, base.Owner.Sources, base.Owner.WireDisplay);
					return;
				case GH_CanvasChannel.Objects:
					RectangleF bounds = Bounds;
					// Skips object drawing when the capsule, grown by a 5-unit margin, is off
					// screen.
					if (canvas.Viewport.IsVisible(ref bounds, 5f))
					{
						GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, this.InputGrip, true);
						GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, this.OutputGrip, true);
						GH_PaletteStyle style = Selected
							? GH_Skin.palette_normal_selected
							: GH_Skin.palette_normal_standard;

						// Hidden previewable (point, line, geometry) parameters use the hidden
						// palette; a lock set afterwards overrides it.
						if (base.Owner is IGH_PreviewObject owner)
						{
							if (owner.Hidden == true && Selected == true)
							{
								style = GH_Skin.palette_hidden_selected;
							}
							else if (owner.Hidden == true && Selected == false)
							{
								style = GH_Skin.palette_hidden_standard;
							}
						}

						// Checked after the hidden state, so a locked palette overrides a hidden
						// one.
						if (base.Owner.Locked == true && Selected == false)
						{
							style = GH_Skin.palette_locked_standard;
						}
						else if (base.Owner.Locked == true && Selected == true)
						{
							style = GH_Skin.palette_locked_selected;
						}

						using (var path = ToHookShape(bounds, 3f))
						{
							using (Brush brush = style.CreateBrush(bounds, canvas.Viewport.Zoom))
							{
								using (Pen pen = new Pen(style.Edge))
								{
									graphics.FillPath(brush, path);
									graphics.DrawPath(pen, path);
								}
							}
						}

						// The inner highlight fades with zoom and is skipped once the medium fade
						// reaches zero.
						int alpha = Convert.ToInt32((float)0.75 * GH_Canvas.ZoomFadeMedium);
						if (alpha > 0)
						{
							// The highlight is shrunk by one unit and uses radius 2 so it sits
							// inside the main edge.
							bounds.Inflate(-1f, -1f);
							bounds.Width -= .5f;
							var color1 = Color.FromArgb(alpha, Color.White);
							var color2 = Color.FromArgb(0, Color.White);

							using (var path = ToHookShape(bounds, 2f))
							{
								using (var brush = new LinearGradientBrush(bounds, color1, color2, LinearGradientMode.Vertical))
								{
									brush.WrapMode = WrapMode.TileFlipXY;

									using (var pen = new Pen(brush))
									{
										graphics.DrawPath(pen, path);
									}
								}
							}
						}

						alpha = GH_Canvas.ZoomFadeLow;
						// The icon is drawn inside this check too, so a blank nickname or a zoom
						// where the low fade is zero hides both the text and the icon.
						if (alpha > 0 && string.IsNullOrWhiteSpace(this.Owner.NickName) == false)
						{
							PointF point = new PointF(this._nameBounds.X + this._nameBounds.Width * 0.5f, this._nameBounds.Y + this._nameBounds.Height * 0.5f);

							GH_GraphicsUtil.RenderCenteredText(graphics, base.Owner.NickName, GH_FontServer.StandardAdjusted, style.Text, point);
							// This draws custom param icon.
							GH_GraphicsUtil.RenderIcon(graphics, this._iconBounds, Owner.Icon_24x24);
						}
					}
					return;
				default:
					base.Render(canvas, graphics, channel);
					return;
			}
		}

		public override void SetupTooltip(PointF point, GH_TooltipDisplayEventArgs e)
		{
			// The nickname is appended in parentheses only when it differs from Name under
			// case-sensitive ordinal comparison.
			if (base.Owner.Name.Equals(base.Owner.NickName, StringComparison.Ordinal))
			{
				e.Title = base.Owner.Name;
			}
			else
			{
				e.Title = base.Owner.Name + " (" + base.Owner.NickName + ")";
			}
			e.Icon = base.Owner.Icon_24x24;
			e.Text = base.Owner.Description;

			string atMost = "unlimited";
			// Int32.MaxValue is shown as "unlimited"; any smaller AtMost is printed as a number.
			if (base.Owner.AtMost < Int32.MaxValue)
				atMost = string.Format("{0}", base.Owner.AtMost);

			e.Description = string.Format("At least: {0}{1}", base.Owner.AtLeast, Environment.NewLine) + "At most: " + atMost + Environment.NewLine + "Prompt: " + base.Owner.ImpliedPrompt;
		}
	}
}
