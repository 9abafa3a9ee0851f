/*
 * Draws a list of genomes as a parallel-coordinates graph and lets the user pick one by clicking.
 * Genomes arrive through AddGenome and leave through Clear. Painting and hit-testing both lay out
 * each genome's line with Polyline over GraphBounds (the client area less Padding) and GeneCount,
 * so a click is tested against the same geometry that was drawn. A left click replaces the
 * selection and raises SelectionChanged, while setting SelectedGenome in code only repaints. Lines
 * are tinted by fitness within the range of the shown genomes, and the selected line is drawn last
 * so it stays on top.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Galapagos.Solvers;

namespace Galapagos.GUI
{
    /// <summary>
    /// Parallel-coordinates graph of genomes: a vertical axis a gene, every genome a line through
    /// its normalised gene values, over the band the population spans. Clicking picks the nearest
    /// line.
    /// </summary>
    public class GP_GenomeGraph : GP_FeedbackControl
    {
        private readonly List<GP_Genome> m_genomes = new List<GP_Genome>();
        private GP_Genome m_selected;

        public event EventHandler<GP_GenomeEventArgs> SelectionChanged;

        public GP_GenomeGraph()
        {
            PopulationLimitEdge = Color.Navy;
            PopulationLimitFill = Color.LightSteelBlue;
            SelectedGraph = Color.DarkRed;
            SelectedBlur = Color.Gold;
        }

        public Color PopulationLimitEdge { get; set; }
        public Color PopulationLimitFill { get; set; }
        public Color SelectedGraph { get; set; }
        public Color SelectedBlur { get; set; }

        public List<GP_Genome> Genomes
        {
            get { return m_genomes; }
        }

        /// <summary>
        /// The selected genome. Setting it selects without raising SelectionChanged.
        /// </summary>
        public GP_Genome SelectedGenome
        {
            get { return m_selected; }
            set
            {
                // A genome that is not in the list clears the selection instead of being selected.
                m_selected = (value != null && m_genomes.Contains(value)) ? value : null;
                Invalidate();
            }
        }

        public void AddGenome(IEnumerable<GP_Genome> genomes)
        {
            if (genomes == null) return;
            foreach (GP_Genome genome in genomes)
            {
                // Nulls are dropped here, so the paint and hit-test loops can read Count on the
                // genomes added this way without checking for null.
                if (genome != null) m_genomes.Add(genome);
            }
            Invalidate();
        }

        public void Clear()
        {
            m_genomes.Clear();
            m_selected = null;
            Invalidate();
        }

        private Rectangle GraphBounds
        {
            get
            {
                Rectangle rec = ClientRectangle;
                rec.X += Padding.Left;
                rec.Y += Padding.Top;
                rec.Width -= Padding.Horizontal;
                rec.Height -= Padding.Vertical;
                return rec;
            }
        }

        /// <summary>
        /// The longest genome sets the number of axes, and shorter genomes end partway across. With
        /// genomes of 3 and 5 genes there are 5 axes, and the 3-gene line stops at the middle axis
        /// (x = 2/4 of the width).
        /// </summary>
        private int GeneCount
        {
            get
            {
                int count = 0;
                foreach (GP_Genome g in m_genomes) count = Math.Max(count, g.Count);
                return count;
            }
        }

        private PointF[] Polyline(GP_Genome genome, Rectangle bounds, int genes)
        {
            PointF[] points = new PointF[genome.Count];
            for (int i = 0; i < genome.Count; i++)
            {
                // With one axis there is no spacing to divide by (genes - 1 would be zero), so
                // that axis is centred. A normalised value of 0 sits on the bottom edge and 1 on
                // the top edge.
                float x = genes < 2 ? bounds.Left + 0.5f * bounds.Width : bounds.Left + (float)i / (genes - 1) * bounds.Width;
                float y = (float)(bounds.Bottom - genome[i].NormalisedValue * bounds.Height);
                points[i] = new PointF(x, y);
            }
            return points;
        }

        /// <summary>
        /// The genome whose line passes nearest to a client point (within 6 pixels), or null.
        /// </summary>
        public GP_Genome GenomeAt(Point pt)
        {
            Rectangle bounds = GraphBounds;
            int genes = GeneCount;
            GP_Genome nearest = null;
            // Only lines within 6 pixels can win. Because the test is strictly less, a later
            // genome at exactly the same distance does not replace an earlier one.
            double best = 6.0;
            foreach (GP_Genome genome in m_genomes)
            {
                PointF[] line = Polyline(genome, bounds, genes);
                for (int i = 0; i < line.Length; i++)
                {
                    PointF a = line[i];
                    // The last point is paired with itself, so a one-gene genome, which is never
                    // drawn as a line, can still be picked near its single point.
                    PointF b = (i + 1 < line.Length) ? line[i + 1] : line[i];
                    double d = SegmentDistance(pt, a, b);
                    if (d < best) { best = d; nearest = genome; }
                }
            }
            return nearest;
        }

        private static double SegmentDistance(Point p, PointF a, PointF b)
        {
            double dx = b.X - a.X, dy = b.Y - a.Y;
            double len = dx * dx + dy * dy;
            // t is the projection of p onto ab as a fraction of the segment's length. Clamping it
            // to [0, 1] measures the distance to the segment rather than to the whole line.
            // Example: a=(0,0), b=(10,0), p=(15,3) gives t=1.5, clamped to 1, so the distance is
            // to (10,0), about 5.83.
            double t = len > 0 ? ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len : 0;
            t = Math.Max(0, Math.Min(1, t));
            double x = a.X + t * dx - p.X, y = a.Y + t * dy - p.Y;
            return Math.Sqrt(x * x + y * y);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left) return;
            // A click away from every line selects null, which clears the selection, and the event
            // is still raised.
            m_selected = GenomeAt(e.Location);
            Invalidate();
            EventHandler<GP_GenomeEventArgs> handler = SelectionChanged;
            if (handler != null) handler(this, new GP_GenomeEventArgs(m_selected));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            Rectangle bounds = GraphBounds;
            int genes = GeneCount;
            if (genes == 0 || bounds.Width <= 0 || bounds.Height <= 0) return;
            g.SmoothingMode = SmoothingMode.AntiAlias;

            for (int i = 0; i < genes; i++)
            {
                float x = genes < 2 ? bounds.Left + 0.5f * bounds.Width : bounds.Left + (float)i / (genes - 1) * bounds.Width;
                g.DrawLine(SystemPens.ControlLight, x, bounds.Top, x, bounds.Bottom);
            }

            // The band between the lowest and highest value of each gene.
            if (genes > 1)
            {
                // The highs fill the array left to right and the lows fill it back from the end,
                // so the points trace one closed outline. With 3 genes, the highs go to slots 0,
                // 1, 2 and the lows to 5, 4, 3.
                PointF[] band = new PointF[2 * genes];
                for (int i = 0; i < genes; i++)
                {
                    // For values in [0, 1], starting with lo at 1 and hi at 0 lets the first value
                    // seen set both.
                    double lo = 1, hi = 0;
                    foreach (GP_Genome genome in m_genomes)
                    {
                        if (i >= genome.Count) continue;
                        lo = Math.Min(lo, genome[i].NormalisedValue);
                        hi = Math.Max(hi, genome[i].NormalisedValue);
                    }
                    float x = bounds.Left + (float)i / (genes - 1) * bounds.Width;
                    band[i] = new PointF(x, (float)(bounds.Bottom - hi * bounds.Height));
                    band[2 * genes - 1 - i] = new PointF(x, (float)(bounds.Bottom - lo * bounds.Height));
                }
                using (SolidBrush fill = new SolidBrush(Color.FromArgb(80, PopulationLimitFill)))
                using (Pen edge = new Pen(PopulationLimitEdge))
                {
                    g.FillPolygon(fill, band);
                    g.DrawPolygon(edge, band);
                }
            }

            double min, max;
            // The result is ignored. With no scored genome, min stays above max, and FitnessColour
            // then falls back to its middle colour.
            FitnessRange(m_genomes, out min, out max);
            foreach (GP_Genome genome in m_genomes)
            {
                // DrawLines needs at least two points, so genomes with fewer than two genes are
                // skipped. The selected genome is drawn separately below.
                if (genome == m_selected || genome.Count < 2) continue;
                using (Pen pen = new Pen(Color.FromArgb(120, FitnessColour(genome.FitnessInternal, min, max))))
                {
                    g.DrawLines(pen, Polyline(genome, bounds, genes));
                }
            }
            if (m_selected != null && m_selected.Count >= 2)
            {
                PointF[] line = Polyline(m_selected, bounds, genes);
                // A wide translucent pen under a thin solid one gives the selected line a halo.
                using (Pen blur = new Pen(Color.FromArgb(150, SelectedBlur), 6f))
                using (Pen pen = new Pen(SelectedGraph, 2f))
                {
                    g.DrawLines(blur, line);
                    g.DrawLines(pen, line);
                }
            }
        }
    }
}
