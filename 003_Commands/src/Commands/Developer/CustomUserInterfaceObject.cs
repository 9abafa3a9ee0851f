/*
 * Shows a clickable text dot in Rhino viewports that cycles through four constraint labels (I, G0,
 * G1 and G2), each with its own dot color and tooltip text. A mouse click changes _state and
 * restyles the dot. Hovering opens a borderless floating window holding ttLabel, and leaving the
 * dot closes that window. ttLabel outlives each window, so text set by a click also shows in later
 * tooltips.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.Developer
{
    public class CustomUserInterfaceObject : TextDotUserInterfaceObject
    {
        /// <summary>
        /// Index 0–3 into the switch tables in OnMouseDown. It starts at 0 to match the "I" text
        /// that the creating command passes in.
        /// </summary>
        private int _state = 0;
        private readonly RhinoDoc _doc;
        private readonly Point3d _loc;
        /// <summary>
        /// Null whenever the pointer is not over the dot. OnMouseEnter and OnMouseLeave keep at
        /// most one window alive.
        /// </summary>
        private Form _floatingPanel;
        private Label ttLabel = new Label{ Text = "This is an internal constraint"};

        public CustomUserInterfaceObject(RhinoDoc doc, Point3d location, string text) : base(location, text)
        {
            _doc = doc;
            _loc = location;
            MouseOverTextHeight = TextHeight + 1;
        }

        protected override void OnMouseDown(MouseState mouse)
        {
            if (mouse.Button == MouseButton.Left)        // Left-click cycles forward, right-click backward through 4 states
                _state = (_state + 1) % 4;
            // Adding 4 before the modulo keeps the result non-negative: from state 0, a
            // right-click gives (0 - 1 + 4) % 4 = 3, which is G2. Other buttons leave the state
            // unchanged, but the dot is still restyled.
            if (mouse.Button == MouseButton.Right)
                _state = (_state - 1 + 4) % 4;

            var color = _state switch
            {
                0 => System.Drawing.Color.Black,    // internal
                1 => System.Drawing.Color.Red,      // G0
                2 => System.Drawing.Color.Green,    // G1
                3 => System.Drawing.Color.Blue,     // G2
                _ => System.Drawing.Color.Black
            };
            var text = _state switch
            {
                0 => "I",
                1 => "G0",
                2 => "G1",
                3 => "G2",
                _ => "G0"
            };
            var ttText = _state switch
            {
                0 => "This is an internal constraint",
                1 => "This is a G0 constraint",
                2 => "This is a G1 constraint",
                3 => "This is a G2 constraint",
                _ => "no contraint",
            };
            Text = text;
            DotBackgroundColor = color;

            // Updates the shared label so an open tooltip shows the new state without being
            // rebuilt.
            ttLabel.Text = ttText;
            _floatingPanel?.Invalidate();

            // Redraws so the viewport shows the new dot text and color.
            _doc.Views.Redraw();
        }

        protected override void OnMouseEnter(MouseState args)
        {
            if (args.View is null) return;

            // Prevents a second window if enter fires again before leave.
            if (_floatingPanel != null) return;
            _floatingPanel = new Form         // show new window
            {
                Padding = 10,
                AutoSize = true,
                Topmost = true,
                ShowInTaskbar = false,
                WindowStyle = WindowStyle.None,
                Content = new TableLayout
                {
                    Rows =
                    {
                        null,
                        new TableRow(null, ttLabel, null),
                        null
                    }
                }
            };
            _floatingPanel.UseRhinoStyle();
            PointF mousePosition = Mouse.Position;   // screen coords. Floating window has its own coords
            // Offsets the window 20 right and 10 down from the cursor so it does not sit under the
            // pointer.
            _floatingPanel.Location = new Eto.Drawing.Point((int)mousePosition.X + 20, (int)mousePosition.Y + 10);
            _floatingPanel.Show();
            base.OnMouseEnter(args);
        }

        protected override void OnMouseLeave(MouseState args)
        {
            if (_floatingPanel != null)
            {
                // Closes, disposes and nulls the window so the next enter builds a fresh one.
                _floatingPanel.Close();
                _floatingPanel.Dispose();
                _floatingPanel = null;
            }
            base.OnMouseLeave(args);
        }
    }
}
