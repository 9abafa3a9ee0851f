/*
 * Draws the component as one horizontal capsule holding a slider rail and grip, and lets the user
 * drag the grip to set the owner's Parameter between 0 and 1. Layout derives the rail and grip
 * rectangles from Bounds and the current Parameter. PrepareForRender builds the capsule that
 * Render draws beneath them. The three mouse handlers share the _drag state: a left press on the
 * grip captures the mouse, the first move records undo and autosave, later moves rewrite Parameter
 * and expire the solution, and release ends the drag.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Special;


namespace CurveComponents
{
    public class Attributes_CurvePointAt : GH_ResizableAttributes<Component_CurvePointAt>
    {
        /// <summary>
        /// Drag state: 0 when idle, 1 after a left press on the grip, 2 once the mouse has moved;
        /// mouse down, move and up advance and reset it in that order.
        /// </summary>
        int _drag;
        /// <summary>
        /// Canvas point and Parameter at the moment of the press; every move measures from these,
        /// not from the previous move, so rounding does not accumulate.
        /// </summary>
        PointF _preDragPoint;
        double _preDragParameter;
        /// <summary>
        /// Built lazily in PrepareForRender from Bounds; ExpireLayout clears it so a resized box
        /// gets a fresh capsule.
        /// </summary>
        GH_Capsule _capsule;
        Rectangle _rail;
        Rectangle _grip;

        public Attributes_CurvePointAt(Component_CurvePointAt owner)
          : base(owner)
        {
            Pivot = new PointF(0f, 0f);
            Bounds = new RectangleF(0f, 0f, 120f, 20f);
        }

        /// <summary>
        /// Only the left and right borders can be dragged, so the width can change while Layout
        /// holds the height at 20.
        /// </summary>
        protected override Padding SizingBorders
        {
            get { return new Padding(8, 0, 8, 0); }
        }

        protected override Size MinimumSize
        {
            get { return new Size(80, 20); }
        }

        public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if ((e.Button == MouseButtons.Left) && _grip.Contains(GH_Convert.ToPoint(e.CanvasLocation)))
            {
                _drag = 1;
                _preDragPoint = e.CanvasLocation;
                _preDragParameter = Owner.Parameter;
                return GH_ObjectResponse.Capture;
            }
            return base.RespondToMouseDown(sender, e);
        }

        public override GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            if ((_drag == 1) && (e.Button == MouseButtons.Left))
            {
                _drag = 2;
                Owner.TriggerAutoSave(Owner.InstanceGuid);
                Owner.RecordUndoEvent("Curve Point Drag");
            }
            if ((_drag > 1) && (e.Button == MouseButtons.Left))
            {
                // Example: a 120-wide box gives a 100-wide rail and a 30-wide grip, so rangeX is
                // 70, and a 35 pixel move adds 0.5. rangeX is at least 30 because the width never
                // drops below 80.
                var deltaX = e.CanvasX - _preDragPoint.X;
                var rangeX = _rail.Width - _grip.Width;
                var deltaP = (double)deltaX / rangeX;
                var current = _preDragParameter + deltaP;
                if (current < 0.0) current = 0.0;
                if (current > 1.0) current = 1.0;
                // Kept in 0..1 and rounded to three decimals, matching the 0.000 text drawn on the
                // grip.
                current = Math.Round(current, 3);
                Owner.Parameter = current;
                Owner.ExpireSolution(true);
                return GH_ObjectResponse.Handled;
            }
            return base.RespondToMouseMove(sender, e);
        }

        public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
        {
            // A press without any move also ends here, and in that case no undo record was made.
            if (_drag > 0)
            {
                _drag = 0;
                return GH_ObjectResponse.Release;
            }

            return base.RespondToMouseUp(sender, e);
        }

        public override void ExpireLayout()
        {
            base.ExpireLayout();
            _capsule = null;
        }

        protected override void Layout()
        {
            // The height is always forced to 20; the rail is then inset 10 px left and right and 2
            // px top and bottom.
            var w = Math.Max(Bounds.Width, MinimumSize.Width);
            var h = MinimumSize.Height;
            Bounds = new RectangleF(Pivot, new SizeF(w, h));
            _rail = GH_Convert.ToRectangle(Bounds);
            _rail.Inflate(-10, -2);
            _grip = _rail;
            _grip.Width = 30;
            // The grip's left edge sits at Parameter times the free travel: 0.5 on a 100-wide rail
            // puts it 35 px in.
            var deltaX = (_rail.Width - _grip.Width) * Owner.Parameter;
            _grip.X = (int)(_rail.X + deltaX);
        }

        protected override void PrepareForRender(GH_Canvas canvas)
        {
            if (_capsule == null)
            {
                var palette = GH_CapsuleRenderEngine.GetImpliedPalette(Owner);
                _capsule = GH_Capsule.CreateCapsule(Bounds, palette);
                _capsule.AddInputGrip(InputGrip.Y);
                _capsule.AddOutputGrip(OutputGrip.Y);
            }
        }

        protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
        {
            if (channel == GH_CanvasChannel.Wires)
                RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay);

            if (channel == GH_CanvasChannel.Objects)
            {
                _capsule.Render(graphics, Selected, Owner.Locked, Owner.Hidden);

                var brush = new SolidBrush(Color.FromArgb(150, Color.White));
                graphics.FillRectangle(brush, _rail);
                brush.Dispose();

                GH_GraphicsUtil.ShadowRectangle(graphics, _rail, 8, 30);

                // Clipping to the rail keeps the shadows on either side of the grip from spilling
                // onto the capsule.
                graphics.SetClip(_rail);
                GH_GraphicsUtil.ShadowVertical(graphics, _grip.X, _rail.Y, _rail.Bottom, 15, false, 50);
                GH_GraphicsUtil.ShadowVertical(graphics, _grip.Right, _rail.Y, _rail.Bottom, 15, true, 50);
                graphics.ResetClip();

                graphics.FillRectangle(Brushes.White, _grip);
                graphics.DrawRectangle(Pens.Black, _grip);

                var parameterText = string.Format("{0:0.000}", Owner.Parameter);
                var format = new StringFormat(StringFormatFlags.NoWrap)
                {
                    Trimming = StringTrimming.EllipsisCharacter,
                    Alignment = StringAlignment.Center,
                    LineAlignment = StringAlignment.Center
                };
                graphics.DrawString(parameterText, GH_FontServer.StandardAdjusted, Brushes.Black, _grip, format);

                graphics.DrawRectangle(Pens.Black, _rail);
            }
        }
    }
}
