using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Galapagos.Solvers;

namespace Galapagos.GUI
{
    /// <summary>
    /// The fitness along an annealing track: one point per step of the track's genomes.
    /// </summary>
    public class GP_AnnealingTrackDisplay : GP_FeedbackControl
    {
        private IList<GP_Genome> m_history;

        /// <summary>
        /// The genomes of the track (the annealing solver's Track), read at every repaint; null
        /// shows nothing.
        /// </summary>
        public IList<GP_Genome> History
        {
            get { return m_history; }
            set { m_history = value; Invalidate(); }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            IList<GP_Genome> history = m_history;
            if (history == null || history.Count < 2) return;
            Graphics g = e.Graphics;
            Rectangle rec = ClientRectangle;
            rec.Inflate(-4, -4);
            if (rec.Width <= 0 || rec.Height <= 0) return;

            double min, max;
            if (!FitnessRange(history, out min, out max)) return;
            if (max - min < 1e-12) { min -= 0.5; max += 0.5; }

            List<PointF> points = new List<PointF>(history.Count);
            for (int i = 0; i < history.Count; i++)
            {
                if (!history[i].FitnessDefined) continue;
                points.Add(new PointF(rec.Left + (float)i / (history.Count - 1) * rec.Width,
                    (float)(rec.Bottom - (history[i].FitnessInternal - min) / (max - min) * rec.Height)));
            }
            if (points.Count >= 2) g.DrawLines(Pens.DarkRed, points.ToArray());
            g.DrawRectangle(SystemPens.ControlDark, rec);
        }
    }
}
