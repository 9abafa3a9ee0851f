/*
 * Records every temperature it is given and paints the latest as a filled bar and the whole record
 * as a curve, both clamped to 0..1.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Galapagos.GUI
{
    /// <summary>
    /// Temperature of an annealing run: a bar for the current temperature (1 = 100% of the gene
    /// ranges) beside the curve of the temperatures it was given.
    /// </summary>
    public class GP_TemperatureStatistics : GP_FeedbackControl
    {
        private readonly List<double> m_history = new List<double>();
        private double m_temperature;

        public double Temperature
        {
            get { return m_temperature; }
            set
            {
                m_temperature = value;
                // Every assignment appends, even an unchanged value, and nothing here clears the
                // history.
                m_history.Add(value);
                Invalidate();
            }
        }

        public IList<double> History
        {
            get { return m_history.AsReadOnly(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            Rectangle rec = ClientRectangle;
            rec.Inflate(-4, -4);
            // Needs more than 20 pixels: 12 for the bar and 6 for the gap before the curve.
            if (rec.Width <= 20 || rec.Height <= 0) return;

            Rectangle bar = new Rectangle(rec.X, rec.Y, 12, rec.Height);
            float t = (float)Math.Max(0, Math.Min(1, m_temperature));
            g.DrawRectangle(SystemPens.ControlDark, bar);
            g.FillRectangle(Brushes.OrangeRed, bar.X + 1, bar.Bottom - t * bar.Height, bar.Width - 1, t * bar.Height);

            Rectangle curve = new Rectangle(rec.X + 18, rec.Y, rec.Width - 18, rec.Height);
            // DrawLines needs at least two points; with fewer, only the bar is shown.
            if (m_history.Count < 2) return;
            PointF[] points = new PointF[m_history.Count];
            for (int i = 0; i < m_history.Count; i++)
            {
                double v = Math.Max(0, Math.Min(1, m_history[i]));
                // The points spread over the full width whatever their count: 5 entries land at 0,
                // 1/4, 1/2, 3/4 and the whole width.
                points[i] = new PointF(curve.Left + (float)i / (m_history.Count - 1) * curve.Width, (float)(curve.Bottom - v * curve.Height));
            }
            g.DrawLines(Pens.OrangeRed, points);
        }
    }
}
