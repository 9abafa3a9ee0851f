/*
 * Keeps a sorted, capped list of genomes and draws it as fixed-height rows in a control whose
 * height follows the row count. Every change to the contents or the cap goes through Trim and then
 * Rebuild. Trim re-sorts the list, cuts it and drops a selection that fell out. Rebuild resizes
 * and repaints. Painting and hit testing both map a row to y divided by RowHeight, so row i shows
 * list entry i.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Galapagos.Solvers;

namespace Galapagos.GUI
{
    /// <summary>
    /// List of genomes, fittest first: a row a genome with its fitness and a bar per gene. The
    /// control is as tall as its rows, so a scrolling parent can scroll it; clicking a row selects
    /// its genome.
    /// </summary>
    public class GP_GenomeList : GP_FeedbackControl
    {
        public const int RowHeight = 20;

        /// <summary>
        /// Kept fittest first by Trim. Genomes hands out this same list, so changing it directly
        /// skips the sorting, the cap and the resize.
        /// </summary>
        private readonly List<GP_Genome> m_genomes = new List<GP_Genome>();
        private GP_Genome m_selected;
        /// <summary>
        /// Starts unbounded; the MaxCount setter never lets it fall below 1.
        /// </summary>
        private int m_max = int.MaxValue;

        public event EventHandler<GP_GenomeEventArgs> SelectionChanged;

        public GP_GenomeList()
        {
            Height = RowHeight;
        }

        public List<GP_Genome> Genomes
        {
            get { return m_genomes; }
        }

        /// <summary>
        /// The most genomes the list holds; adding more drops the least fit.
        /// </summary>
        public int MaxCount
        {
            get { return m_max; }
            set { m_max = Math.Max(1, value); Trim(); Rebuild(); }
        }

        /// <summary>
        /// The selected genome. Setting it selects without raising SelectionChanged.
        /// </summary>
        public GP_Genome SelectedGenome
        {
            get { return m_selected; }
            set
            {
                // A genome not in the list, or null, clears the selection instead of setting it.
                m_selected = (value != null && m_genomes.Contains(value)) ? value : null;
                Invalidate();
            }
        }

        public void AddGenome(GP_Genome genome)
        {
            if (genome == null) return;
            m_genomes.Add(genome);
            Trim();
            Rebuild();
        }

        public void AddGenome(IEnumerable<GP_Genome> genomes)
        {
            if (genomes == null) return;
            foreach (GP_Genome genome in genomes)
            {
                if (genome != null) m_genomes.Add(genome);
            }
            Trim();
            Rebuild();
        }

        public void Clear()
        {
            m_genomes.Clear();
            m_selected = null;
            Rebuild();
        }

        private void Trim()
        {
            // Fittest first (Sort is ascending, unscored genomes lowest).
            m_genomes.Sort();
            m_genomes.Reverse();
            // With a cap of 3 and five genomes, RemoveRange(3, 2) drops the last two, which after
            // the reverse are the least fit.
            if (m_genomes.Count > m_max)
            {
                m_genomes.RemoveRange(m_max, m_genomes.Count - m_max);
            }
            // A selected genome cut by the cap would otherwise stay selected but never be drawn.
            if (m_selected != null && !m_genomes.Contains(m_selected)) m_selected = null;
        }

        private void Rebuild()
        {
            // Keeps one row of height even when empty: 0 genomes give 20 pixels, 4 give 80.
            Height = Math.Max(1, m_genomes.Count) * RowHeight;
            Invalidate();
        }

        /// <summary>
        /// The genome in the row under a client y coordinate, or null.
        /// </summary>
        public GP_Genome GenomeAt(int y)
        {
            int row = y / RowHeight;
            // Integer division truncates toward zero, so y from -19 to -1 would give row 0; the y
            // < 0 test rejects those. y = 45 gives row 2.
            if (y < 0 || row >= m_genomes.Count) return null;
            return m_genomes[row];
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button != MouseButtons.Left) return;
            // A click below the last row gives null and clears the selection. The event is raised
            // even when the same genome is clicked again.
            m_selected = GenomeAt(e.Y);
            Invalidate();
            EventHandler<GP_GenomeEventArgs> handler = SelectionChanged;
            if (handler != null) handler(this, new GP_GenomeEventArgs(m_selected));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            double min, max;
            FitnessRange(m_genomes, out min, out max);
            // At a width of 300 the text takes 90 pixels and the bars share 300 - 90 - 4 = 206, so
            // 8 genes get 25.75 each.
            int textWidth = Math.Min(90, Width / 2);

            for (int i = 0; i < m_genomes.Count; i++)
            {
                GP_Genome genome = m_genomes[i];
                Rectangle row = new Rectangle(0, i * RowHeight, Width, RowHeight);
                if (!row.IntersectsWith(e.ClipRectangle)) continue;
                if (genome == m_selected) g.FillRectangle(SystemBrushes.Highlight, row);

                string text = genome.FitnessDefined ? genome.Fitness.ToString("0.####") : "-";
                TextRenderer.DrawText(g, text, Font, new Rectangle(row.X + 2, row.Y, textWidth - 4, row.Height),
                    genome == m_selected ? SystemColors.HighlightText : ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);

                if (genome.Count == 0) continue;
                float barWidth = (float)(Width - textWidth - 4) / genome.Count;
                using (SolidBrush bar = new SolidBrush(FitnessColour(genome.FitnessInternal, min, max)))
                {
                    for (int k = 0; k < genome.Count; k++)
                    {
                        // Bars rise from 3 pixels above the row bottom, scaled to RowHeight - 6 =
                        // 14 pixels. They are at least 1 pixel tall and wide, so a zero gene still
                        // shows.
                        float h = (float)(genome[k].NormalisedValue * (RowHeight - 6));
                        g.FillRectangle(bar, textWidth + k * barWidth, row.Bottom - 3 - h, Math.Max(barWidth - 1, 1), Math.Max(h, 1));
                    }
                }
            }
        }
    }
}
