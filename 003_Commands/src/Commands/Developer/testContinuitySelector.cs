/*
 * Lets the user pick one or more Brep edges and, for each edge, opens a small floating selector
 * centred on the edge's midpoint as it appears on screen. The command turns each midpoint into a
 * screen position in logical pixels and hands it to GTooltip. GTooltip shows the current choice
 * (initially G2). When the pointer enters it, it expands into a vertical list of G0 to G4 and
 * moves the form up so that the selected row stays under the pointer. A left click picks a row and
 * collapses the list, and a right click closes the form. The fields expanded, currentIndex and Loc
 * are shared by the paint and mouse handlers and decide both what is drawn and where the form
 * sits.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    public class testContinuitySelector : Rhino.Commands.Command
    {
        public static testContinuitySelector Instance { get; private set; }
        public override string EnglishName => "testContinuitySelector";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Set up the Get object for edge selection
            GetObject go = new GetObject();
            go.SetCommandPrompt("Select a Brep edge");
            // EdgeFilter combined with SubObjectSelect lets the user pick individual edges of a
            // Brep instead of whole objects.
            go.GeometryFilter = ObjectType.EdgeFilter;
            go.SubObjectSelect = true;
            // The minimum is one edge, and a maximum of zero places no upper limit on the count.
            go.GetMultiple(1, 0);  //multiple selection can only happen when you read multiple times

            // Cancelling or any other non-success result is passed back before any popup is
            // created.
            if (go.CommandResult() != Result.Success)
                return go.CommandResult();

            // Process selected edges
            foreach (var objRef in go.Objects())
            {
                BrepEdge edge = objRef.Edge();
                // Edge() returns null for a reference that is not an edge, and such references are
                // skipped.
                if (edge != null)
                {

                    // Compute mid-point
                    Point3d midPoint = edge.PointAtNormalizedLength(0.5);
                    // The point lies halfway along the edge by arc length, which can differ from
                    // its parameter midpoint. One popup is opened per selected edge.
                    CreateDot(doc, midPoint);

                }
            }

            return Result.Success;
        }

        private void CreateDot(RhinoDoc doc, Point3d midPoint)
        {

            // WorldToClient gives pixels relative to the view's client area. Adding the
            // ScreenRectangle origin turns this into a desktop position, which both
            // Screen.FromPoint and the form Location need.
            Point2d screenLoc = doc.Views.ActiveView.ActiveViewport.WorldToClient(midPoint);
            screenLoc.X += doc.Views.ActiveView.ScreenRectangle.X;
            screenLoc.Y += doc.Views.ActiveView.ScreenRectangle.Y;

            // Adjust the position based on the DPI scale
            double scale = Eto.Forms.Screen.FromPoint(new PointF((float)screenLoc.X, (float)screenLoc.Y)).LogicalPixelSize;
            // With a scale of 1.5, a physical point (1500, 900) becomes the logical point (1000,
            // 600).
            screenLoc.X = (int)(screenLoc.X / scale);
            // Dividing by the display's own scale keeps the popup lined up with the edge.
            screenLoc.Y = (int)(screenLoc.Y / scale);

            // The point is passed uncentred, because GTooltip subtracts half its size itself.
            GTooltip cp = new GTooltip(new Eto.Drawing.Point((int)screenLoc.X, (int)screenLoc.Y));
            cp.Show();


        }
    }
    /// <summary>
    /// Borderless floating selector that draws its own text on a Drawable and switches between a
    /// one-row view and a five-row view.
    /// </summary>
    public class GTooltip : FloatingForm
    {
        Drawable drawable;
        /// <summary>
        /// Row order matters, because a row's index both places it when painting and maps a click
        /// back to the option.
        /// </summary>
        private string[] options = { "G0", "G1", "G2", "G3", "G4" };
        private string selectedOption = "G2";
        private bool expanded = false;
        // Constant values for tooltip
        private readonly int height = 25;
        private readonly int width = 25;
        private readonly int offset = 5;

        /// <summary>
        /// currentIndex is kept in step with selectedOption. It is used to shift the form up on
        /// hover so that the chosen row lines up with the collapsed label.
        /// </summary>
        private int currentIndex;
        /// <summary>
        /// Loc holds the collapsed position, which the form returns to after a click or when the
        /// pointer leaves.
        /// </summary>
        private Eto.Drawing.Point Loc;
        public GTooltip(Eto.Drawing.Point location)
        {
            currentIndex = 2;

            // Integer division gives width / 2 = 12, so a requested point of (400, 300) places the
            // form at (388, 288).
            Location = new Eto.Drawing.Point(location.X - width / 2, location.Y - height / 2);
            Loc = Location;

            Padding = new Padding(0);
            MinimumSize = new Size(width + offset * 2, height + offset);
            WindowStyle = WindowStyle.None;  //if I want to have messy but flexible layout , i have to note delete the window style and set its section size to ture manualy



            // Create the drawable for the tooltip
            drawable = new Drawable { Size = new Size(width + 2 * offset, height + offset), CanFocus = false };
            // AutoSize lets the form follow the drawable's size, which OnPaint changes when the
            // list expands or collapses.
            AutoSize = true;
            // Subscribe to the custom paint event
            drawable.Paint += OnPaint;

            drawable.MouseDown += OnMouseDown;
            drawable.MouseEnter += OnMouseEnter;
            drawable.MouseLeave += OnMouseLeave;
            Content = drawable;
        }


        private void OnPaint(object sender, PaintEventArgs e)
        {
            var graphics = e.Graphics;

            // Clear the drawing area
            graphics.Clear(Colors.Black);

            if (expanded)
            {
                // When expanded, the drawable is 35 wide and 30 × 5 = 150 tall.
                drawable.Size = new Size(width + 2 * offset, (height + offset) * options.Length);
                for (int i = 0; i < options.Length; i++)
                {
                    // Row i starts at y = i × 30. OnMouseDown divides by the same pitch to find
                    // the clicked row.
                    var rect = new RectangleF(offset, i * (height + offset), width, height + offset);

                    var texloc = new PointF(rect.X + 2, rect.Y + 2 + offset);

                    graphics.DrawText(new Eto.Drawing.Font("Arial", 10), Colors.White, texloc, options[i]);
                }
            }
            else
            {
                // Collapsing shrinks the drawable back to a single 30-pixel row.
                drawable.Size = new Size(width + 2 * offset, height + offset);

                graphics.DrawText(new Eto.Drawing.Font("Arial", 10), Colors.White, new PointF(offset + 2, offset + 2), selectedOption);
            }

        }

        private void OnMouseDown(object sender, MouseEventArgs e)
        {

            // The Alternate button is the right mouse button.
            if (e.Buttons == MouseButtons.Alternate) this.Close();   




            if (expanded)
            {
                // A click at Y = 75 gives 75 / 30 = 2, which selects G2. An index outside the list
                // keeps the previous choice but still collapses the list.
                int index = (int)(e.Location.Y / (height + offset));
                if (index >= 0 && index < options.Length)
                {
                    selectedOption = options[index];
                    currentIndex = index;
                }
                expanded = false;
            }
            else
            {
                expanded = true;

            }

            this.SuspendLayout();
            // Layout is suspended while the form moves back to Loc and repaints, so the move and
            // the resize happen together.
            Location = new Eto.Drawing.Point(Loc);
            drawable.Invalidate();
            this.ResumeLayout();

        }

        private void OnMouseEnter(object sender, MouseEventArgs e)
        {
            this.SuspendLayout();

            // With currentIndex 2, the form moves up by 60 pixels, which puts the G2 row where the
            // collapsed label was.
            Location = new Eto.Drawing.Point(Location.X, Location.Y - (height + offset) * currentIndex);

            expanded = true;
            drawable.Invalidate();

            this.ResumeLayout();
        }

        private void OnMouseLeave(object sender, MouseEventArgs e)
        {
            this.SuspendLayout();
            // Leaving the form collapses it and puts it back at Loc, whether or not a choice was
            // made.
            expanded = false;
            Location = new Eto.Drawing.Point(Loc);
            drawable.Invalidate();

            this.ResumeLayout();
        }
    }
}
