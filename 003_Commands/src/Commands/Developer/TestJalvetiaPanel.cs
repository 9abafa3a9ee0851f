using System;
using System.Linq;
using Eto.Forms;
using Eto.Drawing;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Generic panel to test controls
    /// </summary>
    [System.Runtime.InteropServices.Guid("c3180e3a-1d49-40c6-b43c-3d1cf9de4d35")]
    public class TestJalvetiaPanel : Panel
    {
        /// <summary>
        /// initialise panel
        /// </summary>
        public TestJalvetiaPanel()
        {
            var dragSource = new Panel
            {
                Size = new Size(100, 40),
                BackgroundColor = Colors.Red
            };
            // The drag starts from MouseMove rather than MouseDown, and only while the primary
            // button is held, so a plain click or hover never begins one.
            dragSource.MouseMove += (sender, e) =>
            {
                if (e.Buttons == MouseButtons.Primary)
                {
                    DataObject dragData = new DataObject();
                    dragData.Text = "Hello!";

                    Bitmap dragImage = new Bitmap(100, 100, PixelFormat.Format32bppRgba);
                    // The Graphics is disposed before the bitmap goes to DoDragDrop so the drawing
                    // is finished first.
                    using (var g = new Graphics(dragImage))
                    {
                        g.FillEllipse(Colors.Blue, 0, 0, 100, 100);
                    }

                    // The hotspot at 50,50 is the centre of the 100 by 100 image, so the circle
                    // stays centred on the cursor during the drag.
                    dragSource.DoDragDrop(dragData, DragEffects.All, dragImage, new PointF(50, 50));
                }
            };

            var dragDest = new Panel
            {
                Size = new Size(100, 40),
                BackgroundColor = Colors.Blue
            };
            dragDest.AllowDrop = true;
            dragDest.DragEnter += (sender, e) =>
            {
                dragDest.BackgroundColor = Colors.Green;
                // Move is one of the effects offered by the source's DragEffects.All, so the drop
                // is accepted.
                e.Effects = DragEffects.Move; //Apply the DragEffects you want here.
            };
            dragDest.DragOver += (sender, e) =>
            {
                e.SetDropDescription("Drop to {0}", "Here");
                // The effect is set again on every DragOver so the move cursor and drop
                // description stay while the pointer moves over the target.
                e.Effects = DragEffects.Move;
            };
            dragDest.DragDrop += (sender, e) =>
            {
                dragDest.BackgroundColor = Colors.White;
            };
            dragDest.DragLeave += (sender, e) =>
            {
                // Leaving without dropping puts back the starting blue so the next DragEnter shows
                // green again.
                dragDest.BackgroundColor = Colors.Blue;
            };


            // Rows stack the red source above the blue target; the trailing null row takes up the
            // leftover height so both boxes keep their 40 pixel height.
            this.Content = new TableLayout
            {
                Padding = 10,
                Spacing = new Size(4, 4),
                Rows = { dragSource, dragDest, null }
            };
        }

        /// <summary>
        /// Call this function to run code on the panel when it is intialised
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            
        }

        /// <summary>
        /// Call this function to run code on the panel when it has completed loading
        /// </summary>
        protected override void OnLoadComplete(EventArgs e)
        {
            base.OnLoadComplete(e);
            
        }

        /// <summary>
        /// Call this function to run code on the panel when it unloads
        /// </summary>
        protected override void OnUnLoad(EventArgs e)
        {
            base.OnUnLoad(e);
            
        }

        /// <summary>
        /// Call this function to run code on the panel when it is disposed
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }
    }
}
