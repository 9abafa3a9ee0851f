/*
 * A control that paints a one-pixel gray horizontal line through its vertical middle, across its
 * full width.
 */
using Eto.Drawing;
using Eto.Forms;

namespace Commands.UI
{
    class LineCtrl : Drawable
    {
        public override bool Enabled
        {
            set
            {
                // Repaints only on an actual change, avoiding needless invalidation.
                if (base.Enabled != value)
                {
                    base.Enabled = value;
                    Invalidate();
                }
            }
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            DrawLine(e.Graphics);
        }

        internal void DrawLine(Graphics g)
        {
            Color clr = Colors.Gray;
            Pen pen = new Pen(clr, 1f);
            // For a control 20 high, the line runs at y = 10 from x 0 to Width.
            g.DrawLine(pen, 0, Height / 2f , Width, Height / 2f);
        }
    }
}
