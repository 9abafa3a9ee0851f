/*
 * Adds a Compute strip below the component while the owner's AutoCompute is off. Layout reserves
 * the strip, Render draws it, and the mouse handlers track a left press inside it. A release over
 * the strip sets the owner's ComputeOverride and expires its solution, so one recompute runs.
 */
using System.Drawing;
using System.Windows.Forms;

using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;

namespace CurveComponents
{
    /// <summary>
    /// Make2D attributes: while the component is not Automatic, a Compute button under it runs one
    /// solution through the component's one-shot override.
    /// </summary>
    public class Make2DComponentAttributes : GH_ComponentAttributes
    {
        const int ButtonHeight = 22;
        /// <summary>
        /// Empty while AutoCompute is on; Render and both mouse handlers treat an empty rectangle
        /// as meaning there is no button.
        /// </summary>
        RectangleF ButtonBounds;
        bool Pressed;

        public Make2DComponentAttributes(Make2DComponent owner) : base(owner) { }

        /// <summary>
        /// Typed view of the base owner. The cast holds because the constructor only accepts a
        /// Make2DComponent.
        /// </summary>
        new Make2DComponent Owner => (Make2DComponent)base.Owner;

        protected override void Layout()
        {
            base.Layout();
            if (!Owner.AutoCompute)
            {
                var bounds = Bounds;
                // The strip shares the base left edge and width. For example, bounds at 0,0 sized
                // 100x60 give a button at 0,60 sized 100x22, and the union is 100x82.
                ButtonBounds = new RectangleF(bounds.X, bounds.Bottom, bounds.Width, ButtonHeight);
                Bounds = RectangleF.Union(bounds, ButtonBounds);
            }
            else ButtonBounds = RectangleF.Empty;
        }

        protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
        {
            base.Render(canvas, graphics, channel);
            if (channel == GH_CanvasChannel.Objects && !ButtonBounds.IsEmpty)
            {
                var box = ButtonBounds;
                box.Inflate(-2, -2);
                // The button is lit while a change waits for a computation.
                var palette = Pressed ? GH_Palette.Grey : Owner.AwaitingTrigger ? GH_Palette.Warning : GH_Palette.Black;
                using (var capsule = GH_Capsule.CreateTextCapsule(box, box, palette, "Compute"))
                    capsule.Render(graphics, Selected, Owner.Locked, false);
            }
        }

        public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if (e.Button == MouseButtons.Left && !ButtonBounds.IsEmpty && ButtonBounds.Contains(e.CanvasLocation) && !Owner.Locked)
            {
                Pressed = true;
                sender.Refresh();
                // Capture keeps the mouse-up coming here even if the cursor has left the button.
                return GH_ObjectResponse.Capture;
            }
            return base.RespondToMouseDown(sender, e);
        }

        public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if (Pressed)
            {
                Pressed = false;
                // Releasing off the button cancels; only a release still inside it computes.
                if (ButtonBounds.Contains(e.CanvasLocation))
                {
                    Owner.ComputeOverride = true;
                    Owner.ExpireSolution(true);
                }
                sender.Refresh();
                return GH_ObjectResponse.Release;
            }
            return base.RespondToMouseUp(sender, e);
        }
    }
}
