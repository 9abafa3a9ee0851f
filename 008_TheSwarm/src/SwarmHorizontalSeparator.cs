/*
 * Paints the panel as a two-tone horizontal rule across its middle.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace TheSwarm
{
    class SwarmHorizontalSeparator : DBPanel
    {
        /// <summary>
        /// Left empty so that all drawing happens in OnPaintBackground.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
        }
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            // Clear Background.
            e.Graphics.Clear(BackColor);

            // Precalculate separator coordinates.
            int mid = Convert.ToInt32(Math.Floor(0.5 * (ClientRectangle.Top + ClientRectangle.Bottom)));
            // mid floors the vertical centre, so Top 0 and Bottom 7 give 3, and the lighter line
            // sits one pixel below it at 4; both lines are inset 2 pixels at each end.
            int one = mid + 1;
            int left = ClientRectangle.Left + 2;
            int right = ClientRectangle.Right - 2;

            // Draw separator lines.
            Pen penAlpha = new Pen(Color.FromArgb(50, Color.Black));
            Pen penBeta = new Pen(Color.FromArgb(100, Color.White));
            e.Graphics.DrawLine(penAlpha, left, mid, right, mid);
            e.Graphics.DrawLine(penBeta, left, one, right, one);
            penAlpha.Dispose();
            penBeta.Dispose();
        }
    }
}
