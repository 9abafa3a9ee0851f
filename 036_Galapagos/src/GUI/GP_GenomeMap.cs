/*
 * Places genomes as dots in the plane by repeatedly nudging each pair toward its target distance,
 * then paints them coloured by fitness. SetGenomes copies the non-null genomes and computes the
 * whole layout at once. It stores one position per genome, in the same order. OnPaint only scales
 * those stored positions into the control. A change of DistanceWeight or Iterations takes effect
 * at the next SetGenomes, not on repaint or resize.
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
    /// Map of genomes in the plane: genomes that are alike lie close together. The layout moves
    /// the dots, Iterations times, so that their distances approach the genome distances; each move
    /// is DistanceWeight of the mismatch. Fitter genomes are drawn redder.
    /// </summary>
    public class GP_GenomeMap : GP_FeedbackControl
    {
        private List<GP_Genome> m_genomes = new List<GP_Genome>();
        /// <summary>
        /// Parallel to m_genomes: entry i is the position of genome i, and both are replaced
        /// together in SetGenomes.
        /// </summary>
        private PointF[] m_points = new PointF[0];

        public GP_GenomeMap()
        {
            DistanceWeight = 0.005;
            GenomeRadius = 3;
            Iterations = 1000;
        }

        public double DistanceWeight { get; set; }
        public int GenomeRadius { get; set; }
        public int Iterations { get; set; }

        /// <summary>
        /// The genomes on the map, in map order.
        /// </summary>
        public IList<GP_Genome> Genomes
        {
            // The read-only view wraps the list that is current at the call. SetGenomes builds a
            // new list, so a view taken earlier keeps showing the old genomes.
            get { return m_genomes.AsReadOnly(); }
        }

        /// <summary>
        /// The layout position of each genome, in the unit square.
        /// </summary>
        public PointF[] Positions
        {
            // Returns a copy of the array, so callers cannot move the dots.
            get { return (PointF[])m_points.Clone(); }
        }

        public void SetGenomes(IList<GP_Genome> genomes)
        {
            m_genomes = new List<GP_Genome>();
            if (genomes != null)
            {
                foreach (GP_Genome genome in genomes)
                {
                    if (genome != null) m_genomes.Add(genome);
                }
            }
            ComputeLayout(m_genomes);
            Invalidate();
        }

        public void Clear()
        {
            SetGenomes(null);
        }

        private void ComputeLayout(List<GP_Genome> genomes)
        {
            int n = genomes.Count;
            m_points = new PointF[n];
            if (n == 0) return;

            // Genome distance scaled into the unit square: the diagonal of the gene hypercube is 1.
            double[,] target = new double[n, n];
            for (int i = 0; i < n; i++)
            {
                for (int j = i + 1; j < n; j++)
                {
                    double d = 0;
                    // Genomes of different lengths, or with no genes, keep a target of 0 and are
                    // pulled together.
                    if (genomes[i].Count == genomes[j].Count && genomes[i].Count > 0)
                    {
                        d = genomes[i].Distance(genomes[j]) / Math.Sqrt(genomes[i].Count);
                        if (double.IsNaN(d) || double.IsInfinity(d)) d = 0;
                    }
                    target[i, j] = target[j, i] = d;
                }
            }

            double[] x = new double[n], y = new double[n];
            // Seeded by the genome count, so the same genomes in the same order give the same
            // layout again.
            Random random = new Random(n);
            for (int i = 0; i < n; i++)
            {
                x[i] = random.NextDouble();
                y[i] = random.NextDouble();
            }

            // Large maps get fewer passes (about four million pair moves in all), so the window stays
            // responsive.
            int passes = (int)Math.Min(Iterations, Math.Max(10, 4e6 / Math.Max(1.0, 0.5 * n * (n - 1))));
            for (int it = 0; it < passes; it++)
            {
                for (int i = 0; i < n; i++)
                {
                    for (int j = i + 1; j < n; j++)
                    {
                        double dx = x[j] - x[i], dy = y[j] - y[i];
                        double current = Math.Sqrt(dx * dx + dy * dy);
                        // Two dots on the same spot have no direction between them; a random one
                        // avoids dividing by zero.
                        if (current < 1e-9)
                        {
                            dx = random.NextDouble() - 0.5;
                            dy = random.NextDouble() - 0.5;
                            current = Math.Sqrt(dx * dx + dy * dy);
                        }
                        // Each dot of the pair moves DistanceWeight times the mismatch along their
                        // line: toward each other when too far apart, apart when too close. At 0.5
                        // apart with target 0.1 and weight 0.005, each moves 0.002, leaving them
                        // 0.496 apart.
                        double shift = DistanceWeight * (current - target[i, j]) / current;
                        x[i] += shift * dx; y[i] += shift * dy;
                        x[j] -= shift * dx; y[j] -= shift * dy;
                    }
                }
            }

            // Fit the layout into the unit square.
            double x0 = double.MaxValue, x1 = double.MinValue, y0 = double.MaxValue, y1 = double.MinValue;
            for (int i = 0; i < n; i++)
            {
                x0 = Math.Min(x0, x[i]); x1 = Math.Max(x1, x[i]);
                y0 = Math.Min(y0, y[i]); y1 = Math.Max(y1, y[i]);
            }
            // Both axes are divided by the larger extent, so the shape keeps its proportions and
            // the shorter side ends below 1. A single genome has zero extent, and the 1e-9 floor
            // puts it at the origin.
            double size = Math.Max(Math.Max(x1 - x0, y1 - y0), 1e-9);
            for (int i = 0; i < n; i++)
            {
                m_points[i] = new PointF((float)((x[i] - x0) / size), (float)((y[i] - y0) / size));
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            Rectangle rec = ClientRectangle;
            rec.X += Padding.Left + GenomeRadius;
            rec.Y += Padding.Top + GenomeRadius;
            rec.Width -= Padding.Horizontal + 2 * GenomeRadius;
            rec.Height -= Padding.Vertical + 2 * GenomeRadius;
            // Insetting by GenomeRadius keeps dots at the edges of the unit square wholly inside
            // the padding.
            if (rec.Width <= 0 || rec.Height <= 0 || m_points.Length == 0) return;
            float side = Math.Min(rec.Width, rec.Height);
            // The unit square becomes the largest square that fits, centred in the free space.
            float ox = rec.X + 0.5f * (rec.Width - side), oy = rec.Y + 0.5f * (rec.Height - side);

            double min, max;
            FitnessRange(m_genomes, out min, out max);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            for (int i = 0; i < m_points.Length; i++)
            {
                float px = ox + m_points[i].X * side, py = oy + m_points[i].Y * side;
                using (SolidBrush brush = new SolidBrush(FitnessColour(m_genomes[i].FitnessInternal, min, max)))
                {
                    g.FillEllipse(brush, px - GenomeRadius, py - GenomeRadius, 2 * GenomeRadius, 2 * GenomeRadius);
                }
            }
        }
    }
}
