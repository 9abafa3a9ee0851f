/*
 * Draws one column per generation of fitness statistics and turns mouse input into a selected
 * range of generations, a zoom and a pan. SetStatistics copies the list in. OnPaint reads it, or a
 * made-up sample when it is empty and the GP_GUI bogus-data flag is set. Fitness maps to height
 * between the lowest minimum and the highest maximum. Column width and pan set both where OnPaint
 * draws columns and which column GenerationAt finds, so the two stay in step. SelectedIndexChanged
 * is raised only from SetSelection, which handles mouse selection and the clearing in
 * SetStatistics.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Galapagos.Solvers;

namespace Galapagos.GUI
{
    /// <summary>
    /// Fitness chart of an evolution: one column a generation showing the fitness range of its
    /// genomes, their average and the best value. Clicking selects a generation, dragging selects
    /// a range of them; the wheel zooms and a right drag pans.
    /// </summary>
    public class GP_SpeciesStatistics : GP_FeedbackControl
    {
        private List<IGP_FitnessStatistics> m_stats = new List<IGP_FitnessStatistics>();
        /// <summary>
        /// Only added to the generation numbers in the label; it does not shift indices.
        /// </summary>
        private int m_first;
        private double m_scale = 1.0;
        private int m_pan;
        private int m_index0 = -1;
        private int m_index1 = -1;
        private bool m_selecting;
        /// <summary>
        /// -1 while no right drag is under way; otherwise the x where the drag began, with
        /// m_panOrigin holding the pan at that moment.
        /// </summary>
        private int m_panStart = -1;
        private int m_panOrigin;

        public event EventHandler<GP_SelectedIndexEventArgs> SelectedIndexChanged;

        public void SetStatistics(List<IGP_FitnessStatistics> statistics)
        {
            m_stats = (statistics == null) ? new List<IGP_FitnessStatistics>() : new List<IGP_FitnessStatistics>(statistics);
            // A selection past the end of the new list is cleared, which raises
            // SelectedIndexChanged.
            if (m_index0 >= m_stats.Count || m_index1 >= m_stats.Count)
            {
                SetSelection(-1, -1);
            }
            Invalidate();
        }

        public List<IGP_FitnessStatistics> GetStatistics()
        {
            // Returns the copy held by the control, not the list that was passed in; changes to it
            // show at the next repaint.
            return m_stats;
        }

        /// <summary>
        /// The number shown for the first generation.
        /// </summary>
        public int FirstGeneration
        {
            get { return m_first; }
            set { m_first = value; Invalidate(); }
        }

        /// <summary>
        /// Horizontal zoom: 1 gives each generation a 12 pixel column.
        /// </summary>
        public double LogScale
        {
            get { return m_scale; }
            // Kept between 0.1 and 10, so columns are 1.2 to 120 pixels wide.
            set { m_scale = Math.Max(0.1, Math.Min(10.0, value)); Invalidate(); }
        }

        /// <summary>
        /// Horizontal pan in pixels.
        /// </summary>
        public int PanOffset
        {
            get { return m_pan; }
            // Clamped at 0, so the first generation never starts right of the chart's left edge.
            set { m_pan = Math.Max(0, value); Invalidate(); }
        }

        public int SelectedIndex0
        {
            get { return m_index0; }
            // Unlike mouse selection, these setters raise no SelectedIndexChanged and do not check
            // the range.
            set { m_index0 = value; Invalidate(); }
        }

        public int SelectedIndex1
        {
            get { return m_index1; }
            set { m_index1 = value; Invalidate(); }
        }

        private float ColumnWidth
        {
            get { return (float)(12.0 * m_scale); }
        }

        private Rectangle ChartBounds
        {
            get
            {
                Rectangle rec = ClientRectangle;
                rec.Inflate(-4, -4);
                // Leaves a line of text below the chart for the label.
                rec.Height -= Font.Height;
                return rec;
            }
        }

        /// <summary>
        /// The generation under a client x coordinate, or -1.
        /// </summary>
        public int GenerationAt(int x)
        {
            // With the chart's left at 4, pan 30 and a width of 12, x = 50 gives (50 - 4 + 30) /
            // 12 = 6.33, so generation 6. Floor, unlike a cast, turns a small negative into -1, so
            // points just left of the chart miss.
            int index = (int)Math.Floor((x - ChartBounds.Left + m_pan) / ColumnWidth);
            if (index < 0 || index >= m_stats.Count) return -1;
            return index;
        }

        private void SetSelection(int index0, int index1)
        {
            // Dragging within one column calls this repeatedly; the early return limits the event
            // to real changes.
            if (index0 == m_index0 && index1 == m_index1) return;
            m_index0 = index0;
            m_index1 = index1;
            Invalidate();
            EventHandler<GP_SelectedIndexEventArgs> handler = SelectedIndexChanged;
            if (handler != null) handler(this, new GP_SelectedIndexEventArgs(index0, index1));
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            // Takes focus so that wheel messages, which go to the focused control, reach
            // OnMouseWheel.
            Focus();
            if (e.Button == MouseButtons.Left)
            {
                int index = GenerationAt(e.X);
                // A click off the columns selects -1 to -1, clearing the selection, and starts no
                // drag.
                m_selecting = index >= 0;
                SetSelection(index, index);
            }
            else if (e.Button == MouseButtons.Right)
            {
                m_panStart = e.X;
                m_panOrigin = m_pan;
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (m_selecting)
            {
                int index = GenerationAt(e.X);
                // The first clicked generation stays the anchor. The other end may fall before it;
                // OnPaint orders the two.
                if (index >= 0) SetSelection(m_index0, index);
            }
            else if (m_panStart >= 0)
            {
                // Moving the mouse right by 20 pixels lowers the pan by 20, so the columns follow
                // the mouse.
                PanOffset = m_panOrigin - (e.X - m_panStart);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            m_selecting = false;
            m_panStart = -1;
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            // 1.25 and 0.8 undo each other, so a notch in and a notch out return to the same scale
            // unless a limit was hit.
            LogScale = m_scale * (e.Delta > 0 ? 1.25 : 0.8);
        }

        private List<IGP_FitnessStatistics> Displayed
        {
            get
            {
                // Real statistics take precedence; the sample only fills an empty chart when the
                // GP_GUI flag is set.
                if (m_stats.Count > 0 || !GP_GUI.UseBogusDataInGUI) return m_stats;
                // A preview: a rising curve of made-up generations.
                List<IGP_FitnessStatistics> sample = new List<IGP_FitnessStatistics>();
                for (int i = 0; i < 20; i++)
                {
                    GP_FitnessStatistics s = new GP_FitnessStatistics();
                    s.GenomesIncluded = 1;
                    // Generation 0 gets maximum 0, minimum -0.5 and average -0.25; later maxima
                    // rise toward 1.
                    s.MaximumFitness = 1 - Math.Exp(-0.2 * i);
                    s.MinimumFitness = s.MaximumFitness - 0.5 * Math.Exp(-0.1 * i);
                    s.AverageFitness = 0.5 * (s.MinimumFitness + s.MaximumFitness);
                    sample.Add(s);
                }
                return sample;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            Rectangle chart = ChartBounds;
            if (chart.Width <= 0 || chart.Height <= 0) return;

            List<IGP_FitnessStatistics> stats = Displayed;
            double min = double.MaxValue, max = double.MinValue;
            foreach (IGP_FitnessStatistics s in stats)
            {
                if (s.GenomesIncluded == 0) continue;
                min = Math.Min(min, s.MinimumFitness);
                max = Math.Max(max, s.MaximumFitness);
            }
            // With no generation holding genomes, min stays above max and nothing is drawn, not
            // even the frame or the label.
            if (min > max) return;
            // A flat range would divide by zero in y; if every value is 2, the range becomes 1.5
            // to 2.5.
            if (max - min < 1e-12) { min -= 0.5; max += 0.5; }

            Func<double, float> y = f => (float)(chart.Bottom - (f - min) / (max - min) * chart.Height);
            float w = ColumnWidth;
            // The old clip is kept so the frame and label, which lie on or outside the chart edge,
            // can be drawn after it is restored.
            Region clip = g.Clip;
            g.SetClip(chart);

            int lo = Math.Min(m_index0, m_index1), hi = Math.Max(m_index0, m_index1);
            PointF previous = PointF.Empty;
            using (SolidBrush range = new SolidBrush(Color.FromArgb(60, 0, 0, 150)))
            using (SolidBrush selected = new SolidBrush(Color.FromArgb(80, 255, 200, 0)))
            using (Pen best = new Pen(Color.DarkRed, 2f))
            {
                for (int i = 0; i < stats.Count; i++)
                {
                    IGP_FitnessStatistics s = stats[i];
                    float x = chart.Left + i * w - m_pan;
                    if (lo >= 0 && i >= lo && i <= hi)
                    {
                        g.FillRectangle(selected, x, chart.Top, w, chart.Height);
                    }
                    if (s.GenomesIncluded == 0) continue;
                    float top = y(s.MaximumFitness), bottom = y(s.MinimumFitness);
                    g.FillRectangle(range, x + 1, top, Math.Max(w - 2, 1), Math.Max(bottom - top, 1));
                    g.FillRectangle(Brushes.Black, x + 0.5f * w - 1, y(s.AverageFitness) - 1, 2, 2);
                    PointF current = new PointF(x + 0.5f * w, top);
                    // Generations without genomes are skipped before previous is updated, so the
                    // best line bridges across them.
                    if (i > 0 && !previous.IsEmpty) g.DrawLine(best, previous, current);
                    previous = current;
                }
            }
            g.Clip = clip;
            g.DrawRectangle(SystemPens.ControlDark, chart);

            string label = stats.Count == 0 ? "No generations" :
                String.Format("Generations {0}-{1}   Fitness {2:0.####} to {3:0.####}", m_first, m_first + stats.Count - 1, min, max);
            TextRenderer.DrawText(g, label, Font, new Point(chart.Left, chart.Bottom + 2), ForeColor);
        }
    }
}
