/*
 * Asks for a point, then shows a borderless floating text box centred on that point's screen
 * position over the active view. The form recomputes its location once loaded and whenever the
 * owner window moves or resizes, and it detaches those handlers on unload. It closes on Enter,
 * Escape or loss of focus.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;
using System;
using Rhino.Input;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
	public class TestShowTextboxAtPointCommand : Rhino.Commands.Command
	{
		public override string EnglishName => "TestShowTextboxAtPoint";

		protected override Result RunCommand(RhinoDoc doc, RunMode mode)
		{
			if (RhinoGet.GetPoint("Pick a point", false, out Point3d point) != Result.Success)
				return Result.Cancel;

			// The view comes from RhinoDoc.ActiveDoc; without an active view, the command fails
			// after the point has been picked.
			var viewport = RhinoDoc.ActiveDoc.Views.ActiveView;

			if (viewport == null)
				return Result.Failure;

			var mainWindow = RhinoEtoApp.MainWindowForDocument(doc);
			if (mainWindow == null)
				return Result.Failure;
			// show textbox form at the point
			var textboxWindow = new BorderlessTextboxForm(mainWindow, viewport.ActiveViewport, point);
			textboxWindow.Show();

			return Result.Success;
		}

		class BorderlessTextboxForm : FloatingForm
		{
			readonly TextBox _textBox;
			readonly RhinoViewport _viewport;
			readonly Point3d _point;

			public string Text { get => _textBox.Text; set => _textBox.Text = value; }

			protected override void OnLoadComplete(EventArgs e)
			{
				base.OnLoadComplete(e);
				SetLocation();
				Owner.LocationChanged += Owner_LocationChanged;
				Owner.SizeChanged += Owner_LocationChanged;
			}

			protected override void OnUnLoad(EventArgs e)
			{
				base.OnUnLoad(e);
				Owner.LocationChanged -= Owner_LocationChanged;
				Owner.SizeChanged -= Owner_LocationChanged;
			}

			protected override void OnLostFocus(EventArgs e)
			{
				base.OnLostFocus(e);
				// close when we lose focus
				Close();
			}

			void Owner_LocationChanged(object sender, EventArgs e)
			{
				SetLocation();
			}

			/// <summary>
			/// Projects the world point to viewport client coordinates, then to screen coordinates,
			/// then to Eto screen coordinates; on macOS the result is divided by the screen's
			/// logical pixel size. Subtracting half the form size centres the form, so a point at
			/// 500,300 with a 200 by 24 form gives 400,288.
			/// </summary>
			void SetLocation()
			{
				// get point to place form at
				var mwp = _viewport.ClientToScreen(_viewport.WorldToClient(_point));
				var pt = mwp.ToEtoScreen(Screen);
				if (HostUtils.RunningOnOSX)
				{
					pt /= Screen.LogicalPixelSize;
				}
				// place 50% inside of form
				var etoPoint = pt - Size / 2;
				Location = (Eto.Drawing.Point)etoPoint;
			}

			public BorderlessTextboxForm(Window owner, RhinoViewport activeViewport, Point3d point)
			{
				_viewport = activeViewport;
				_point = point;
				Owner = owner;
				Resizable = false;
				Maximizable = false;
				Minimizable = false;
				ShowInTaskbar = false;
				Padding = 0;
				WindowStyle = WindowStyle.None;
				BackgroundColor = Colors.Transparent;
				// The text box, 200 wide, is the whole content; the size set at the end of the
				// constructor comes from its preferred size and is applied only on Windows.
				_textBox = new TextBox { Width = 200 };
				Content = _textBox;
				_textBox.Focus();
				_textBox.KeyDown += (s, e) =>
				{
					// close on enter or escape
					if (e.Key == Keys.Enter || e.Key == Keys.Escape)
						Close();
				};

				// calculate size once loaded
				if (HostUtils.RunningOnWindows)
					Size = (Size)Content.GetPreferredSize();
			}
		}
	}
}
