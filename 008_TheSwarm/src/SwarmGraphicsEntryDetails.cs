/*
 * Draws a callout frame around a box, with a pointer toward an anchor point. RenderFrame builds
 * its paths with RoundedRectangle and AnchorIndicator. It paints them in order as a soft shadow,
 * the pointer, a gradient background and a highlight edge, disposing each pen, brush and path it
 * creates.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace TheSwarm
{
    class SwarmGraphicsEntryDetails
    {
        internal Rectangle m_box;
        internal Point m_anchor;

        public SwarmGraphicsEntryDetails(Rectangle box, Point anchor)
        {
            m_box = box;
            m_anchor = anchor;
        }

        /// <summary>
        /// Rectangle is a value type, so Inflate changes only this copy; offset grows each side and
        /// a negative one shrinks it. r is the corner arc diameter, twice radius, and the arcs run
        /// clockwise from the top-left before CloseFigure adds the straight edges.
        /// </summary>
        internal static GraphicsPath RoundedRectangle(Rectangle rec, int offset, int radius)
        {
            rec.Inflate(offset, offset);
            int r = 2 * radius;
            GraphicsPath gp = new GraphicsPath();

            gp.AddArc(rec.X, rec.Y, r, r, 180, 90);
            gp.AddArc(rec.Right - r, rec.Y, r, r, 270, 90);
            gp.AddArc(rec.Right - r, rec.Bottom - r, r, r, 0, 90);
            gp.AddArc(rec.X, rec.Bottom - r, r, r, 90, 90);
            gp.CloseFigure();

            return gp;
        }
        /// <summary>
        /// Builds a triangle from the anchor to two points on the box edge it lies beyond, each
        /// spread by the anchor's distance from that edge; box X 100 and anchor (80, 50) give (100,
        /// 30) and (100, 70).
        /// </summary>
        internal GraphicsPath AnchorIndicator()
        {
            // Gets the coordinates of the anchor.
            Point anchor, next, prev;
            anchor = m_anchor;
            next = prev = anchor;

            // The polygon needs two extra points on the same side as the anchor.
            if (anchor.X < m_box.X)
            {
                int hang = Math.Abs(anchor.X - m_box.X);
                next = new Point(m_box.X, anchor.Y - hang);
                prev = new Point(m_box.X, anchor.Y + hang);
            }
            // Or on the right side...
            if (anchor.X > m_box.Right)
            {
                int hang = Math.Abs(anchor.X - m_box.Right);
                next = new Point(m_box.Right, anchor.Y - hang);
                prev = new Point(m_box.Right, anchor.Y + hang);
            }
            // Or on the top side...
            if (anchor.Y < m_box.Y)
            {
                // The checks are independent, so an anchor both beside and above or below the box
                // takes the vertical case's points, and an anchor inside the box leaves all three
                // points equal.
                int hang = Math.Abs(anchor.Y - m_box.Y);
                next = new Point(anchor.X - hang, m_box.Y);
                prev = new Point(anchor.X + hang, m_box.Y);
            }
            // Or on the bottom side.
            if (anchor.Y > m_box.Bottom)
            {
                int hang = Math.Abs(anchor.Y - m_box.Bottom);
                next = new Point(anchor.X - hang, m_box.Bottom);
                prev = new Point(anchor.X + hang, m_box.Bottom);
            }

            GraphicsPath gp = new GraphicsPath();
            Point[] pts = { anchor, next, prev };

            gp.AddLines(pts);
            gp.CloseFigure();
            return gp;
        }
        public void RenderFrame(Graphics g)
        {
            // Generate "DropShadow".
            for (int offset = 1; offset < 5; ++offset)
            {
                Pen penShadow = new Pen(Color.FromArgb(20, Color.Black), offset);
                // Over four passes the pen widens from 1 to 4 pixels while the outline goes from 1
                // pixel inside to 2 outside and the corner radius from 3 to 6, stacking faint
                // strokes into a soft edge.
                GraphicsPath gpShadow = RoundedRectangle(m_box, (offset - 2), (offset + 2));
                g.DrawPath(penShadow, gpShadow);

                gpShadow.Dispose();
                penShadow.Dispose();
            }

            // Generate Anchor indicator.
            GraphicsPath gpAnchor = AnchorIndicator();
            // Filled before the background so the box covers the triangle's base.
            g.FillPath(Brushes.Black, gpAnchor);
            gpAnchor.Dispose();

            // Generate background.
            GraphicsPath gpRounded = RoundedRectangle(m_box, 0, 4);
            LinearGradientBrush backgroundBrush = new LinearGradientBrush(m_box, Color.FromArgb(150, Color.Black), Color.FromArgb(220, Color.Black), LinearGradientMode.Vertical);
            backgroundBrush.WrapMode = WrapMode.TileFlipXY;
            g.FillPath(backgroundBrush, gpRounded);
            g.DrawPath(Pens.Black, gpRounded);
            backgroundBrush.Dispose();
            gpRounded.Dispose();

            // Generate Bloom from background.
            GraphicsPath gpBloom = RoundedRectangle(m_box, -1, 3);
            // The highlight is drawn 1 pixel inside the border, fading from nearly opaque white at
            // the top to transparent at the bottom.
            LinearGradientBrush bloomBrush = new LinearGradientBrush(m_box, Color.FromArgb(220, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical);
            bloomBrush.WrapMode = WrapMode.TileFlipXY;
            Pen penBloom = new Pen(bloomBrush);
            g.DrawPath(penBloom, gpBloom);
            bloomBrush.Dispose();
            penBloom.Dispose();
            gpBloom.Dispose();
        }
    }
}
