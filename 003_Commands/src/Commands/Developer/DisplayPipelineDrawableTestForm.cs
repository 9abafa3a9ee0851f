// DisplayPipelineDrawable interaction test.  The same scene is drawn and wired up twice: once on
// an Eto Drawable, once on a DisplayPipelineDrawable.
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.Developer
{
	/// <summary>
	/// Holds one test scene's state, drawing and input handling. The form makes one instance per
	/// surface, so the two surfaces never share state. The host calls Paint from its Paint event
	/// and forwards input events here. Each handler updates the state and calls Note, which fires
	/// Changed to request a repaint; Paint then reports the readout through Status.
	/// </summary>
	sealed class DisplayPipelineDrawableScene
	{
		PointF _circle = new PointF(140, 120);	// scene coordinates
		bool _dragging;
		/// <summary>
		/// Pointer position relative to the centre at grab time, so a drag does not make the circle
		/// jump to the cursor.
		/// </summary>
		PointF _dragOffset;
		float _zoom = 1.0f;
		string _caption = "Type here";
		int _frames;
		string _lastEvent = "-";

		public Action Changed;			// invalidates the surface
		public Action<string> Status;	// readout text

		const float Radius = 36;

		/// <summary>
		/// Draws the background, grid, title and gradient bar in control units, then the shapes,
		/// circle and caption under the zoom scale. SaveTransform and RestoreTransform bracket the
		/// scale, so each paint starts unscaled. The frame count rises once per call.
		/// </summary>
		public void Paint(Graphics g, RectangleF clip, string title)
		{
			_frames++;

			// background and grid, unscaled
			g.FillRectangle(Color.FromArgb(246, 246, 246), clip);
			var grid = Color.FromArgb(220, 220, 220);
			using (var gridPen = new Pen(grid, 1f))
			{
				for (float x = 0; x < clip.Width; x += 20)
					g.DrawLine(gridPen, x, 0, x, clip.Height);
				for (float y = 0; y < clip.Height; y += 20)
					g.DrawLine(gridPen, 0, y, clip.Width, y);
			}
			using (var font = new Font(SystemFont.Bold, 12))
				g.DrawText(font, Colors.Black, 10, 8, title);

			var start = new PointF(10, 0);
			// Keeps the gradient end at least one unit right of its start at x 10, so the brush
			// never has zero length; a clip 15 wide gives 5, which is raised to 11.
			var end = new PointF(Math.Max(11, clip.Width - 10), 0);
			using (var gradient = new LinearGradientBrush(Colors.SteelBlue, Colors.Orange, start, end))
				g.FillRectangle(gradient, 10, clip.Height - 24, clip.Width - 20, 14);

			// the scene, by a zoom transform
			g.SaveTransform();
			g.ScaleTransform(_zoom, _zoom);

			using (var outline = new Pen(Colors.DarkSlateGray, 3) { LineCap = PenLineCap.Round, LineJoin = PenLineJoin.Round })
			{
				g.DrawPolygon(outline, new[] { new PointF(30, 220), new PointF(90, 180), new PointF(150, 240), new PointF(60, 260) });

				using (var path = new GraphicsPath())
				{
					path.AddCurve(new[] { new PointF(180, 260), new PointF(220, 190), new PointF(260, 250), new PointF(300, 200) });
					g.DrawPath(outline, path);
				}

				using (var rectPen = new Pen(Colors.Crimson, 2) { DashStyle = DashStyles.Dash })
					g.DrawRectangle(rectPen, 220, 60, 90, 60);
			}

			var body = _dragging ? Colors.Orange : Colors.CornflowerBlue;
			g.FillEllipse(body, _circle.X - Radius, _circle.Y - Radius, Radius * 2, Radius * 2);
			g.DrawEllipse(Colors.Black, _circle.X - Radius, _circle.Y - Radius, Radius * 2, Radius * 2);

			using (var font = new Font(SystemFont.Default, 10))
			{
				// Centres the caption under the circle: its left edge is the centre x minus half
				// the measured width, and its top is 4 units below the circle's bottom.
				var size = g.MeasureString(font, _caption);
				g.DrawText(font, Colors.Black, _circle.X - size.Width / 2, _circle.Y + Radius + 4, _caption);
			}

			g.RestoreTransform();

			Status?.Invoke($"frames {_frames}, zoom {_zoom:0.00}, last event: {_lastEvent}");
		}

		// a control position back into scene coordinates
		PointF Scene(PointF control) => new PointF(control.X / _zoom, control.Y / _zoom);

		/// <summary>
		/// Compares the squared distance with the squared radius, so no square root is needed and
		/// points on the rim count as hits. With the centre at 140,120, the point 170,140 gives 900
		/// + 400 = 1300 against 1296, which is a miss.
		/// </summary>
		bool Hit(PointF scene)
		{
			var dx = scene.X - _circle.X;
			var dy = scene.Y - _circle.Y;
			return dx * dx + dy * dy <= Radius * Radius;
		}

		/// <summary>
		/// Records the event text, with the control position rounded to whole units, and requests a
		/// repaint so the readout shows it.
		/// </summary>
		void Note(string what, PointF? at = null)
		{
			_lastEvent = at == null ? what : $"{what} at {at.Value.X:0},{at.Value.Y:0}";
			Changed?.Invoke();
		}

		public void MouseDown(MouseEventArgs e)
		{
			// Input arrives in control units; at zoom 2 the point 280,240 maps to the scene point
			// 140,120.
			var scene = Scene(e.Location);
			// Only a primary press on the circle starts a drag and is marked handled; every press
			// is still noted.
			if (e.Buttons == MouseButtons.Primary && Hit(scene))
			{
				_dragging = true;
				_dragOffset = new PointF(scene.X - _circle.X, scene.Y - _circle.Y);
				e.Handled = true;
			}
			Note("down " + e.Buttons, e.Location);
		}

		public void MouseMove(MouseEventArgs e)
		{
			// Moves without a drag return before Note, so hovering causes no repaint.
			if (!_dragging)
				return;
			var scene = Scene(e.Location);
			_circle = new PointF(scene.X - _dragOffset.X, scene.Y - _dragOffset.Y);
			Note("drag", e.Location);
		}

		public void MouseUp(MouseEventArgs e)
		{
			// Releasing any button ends the drag.
			_dragging = false;
			Note("up " + e.Buttons, e.Location);
		}

		public void MouseDoubleClick(MouseEventArgs e)
		{
			_circle = new PointF(140, 120);
			_zoom = 1.0f;
			e.Handled = true;
			Note("double click", e.Location);
		}

		public void MouseWheel(MouseEventArgs e)
		{
			// Each wheel unit multiplies the zoom by 1.1, and the result is clamped to 0.25 to 4.
			// From 1, a delta of 1 gives 1.1 and a delta of -1 gives about 0.91; at 4, further
			// wheel-up leaves 4.
			_zoom = Math.Max(0.25f, Math.Min(4f, _zoom * (float)Math.Pow(1.1, e.Delta.Height)));
			e.Handled = true;
			Note($"wheel {e.Delta.Height:0.##}", e.Location);
		}

		public void KeyDown(KeyEventArgs e)
		{
			// Arrow keys move the circle 20 scene units with Shift held and 4 without.
			var step = e.Shift ? 20f : 4f;
			switch (e.Key)
			{
				case Keys.Left: _circle.X -= step; break;
				case Keys.Right: _circle.X += step; break;
				case Keys.Up: _circle.Y -= step; break;
				case Keys.Down: _circle.Y += step; break;
				case Keys.Backspace:
					if (_caption.Length > 0)
						_caption = _caption.Substring(0, _caption.Length - 1);
					break;
				// Other keys are noted but not marked handled.
				default:
					Note("key " + e.KeyData);
					return;
			}
			e.Handled = true;
			Note("key " + e.KeyData);
		}

		public void TextInput(TextInputEventArgs e)
		{
			_caption += e.Text;
			Note($"text \"{e.Text}\"");
		}

		public void Focus(bool got) => Note(got ? "got focus" : "lost focus");
	}

	// Two panels side by side.  Type and move the mouse inside both and compare the readouts.
	sealed class DisplayPipelineDrawableTestForm : Form
	{
		/// <summary>
		/// Builds two identically wired surfaces, an Eto Drawable and a DisplayPipelineDrawable,
		/// each with its own scene and status label, so the same input can be compared.
		/// </summary>
		public DisplayPipelineDrawableTestForm()
		{
			Title = "DisplayPipelineDrawable vs Drawable";
			ClientSize = new Size(900, 480);
			Resizable = true;

			var etoScene = new DisplayPipelineDrawableScene();
			var etoStatus = new Label();
			var etoSurface = new Drawable { CanFocus = true };
			etoSurface.Paint += (s, e) => etoScene.Paint(e.Graphics, e.ClipRectangle, "Eto Drawable");
			Wire(etoSurface, etoScene, etoStatus, etoSurface.Invalidate);

			var rhinoScene = new DisplayPipelineDrawableScene();
			var rhinoStatus = new Label();
			var rhinoSurface = new DisplayPipelineDrawable { CanFocus = true };
			rhinoSurface.Paint += (s, e) => rhinoScene.Paint(e.Graphics, e.ClipRectangle, "DisplayPipelineDrawable");
			Wire(rhinoSurface, rhinoScene, rhinoStatus, rhinoSurface.Invalidate);

			// The checkbox writes a global setting and repaints only the DisplayPipelineDrawable;
			// a null Checked state counts as false.
			var magenta = new CheckBox
			{
				Text = "Rasterized drawing in magenta (unticked: skipped)",
				Checked = EtoExtensions.ShowRasterizedDrawingInMagenta
			};
			magenta.CheckedChanged += (s, e) =>
			{
				EtoExtensions.ShowRasterizedDrawingInMagenta = magenta.Checked == true;
				rhinoSurface.Invalidate();
			};

			// The two surfaces share a row that takes the extra height, and each cell scales in
			// width. The status labels sit under them, and the checkbox comes last.
			Content = new TableLayout
			{
				Padding = new Padding(8),
				Spacing = new Size(6, 6),
				Rows =
				{
					new TableRow(new TableLayout
					{
						Spacing = new Size(6, 4),
						Rows =
						{
							new TableRow(new TableCell(etoSurface, true), new TableCell(rhinoSurface, true)) { ScaleHeight = true },
							new TableRow(etoStatus, rhinoStatus)
						}
					}) { ScaleHeight = true },
					magenta
				}
			};
		}

		/// <summary>
		/// Connects one scene to its control. Changed becomes the control's invalidate and Status
		/// writes to the label, replacing any earlier values. Each mouse, key, text and focus event
		/// is forwarded to the matching scene method.
		/// </summary>
		static void Wire(Control control, DisplayPipelineDrawableScene scene, Label status, Action invalidate)
		{
			scene.Changed = invalidate;
			// Skips the label assignment when the text is unchanged, since Paint reports on every
			// frame.
			scene.Status = text => { if (status.Text != text) status.Text = text; };

			control.MouseDown += (s, e) => scene.MouseDown(e);
			control.MouseMove += (s, e) => scene.MouseMove(e);
			control.MouseUp += (s, e) => scene.MouseUp(e);
			control.MouseDoubleClick += (s, e) => scene.MouseDoubleClick(e);
			control.MouseWheel += (s, e) => scene.MouseWheel(e);
			control.KeyDown += (s, e) => scene.KeyDown(e);
			control.TextInput += (s, e) => scene.TextInput(e);
			control.GotFocus += (s, e) => scene.Focus(true);
			control.LostFocus += (s, e) => scene.Focus(false);
		}
	}
}
