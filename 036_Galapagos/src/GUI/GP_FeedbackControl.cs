using System;
using System.Drawing;
using System.Windows.Forms;
using Galapagos.Solvers;

namespace Galapagos.GUI
{
    /// <summary>
    /// Base of the solver's feedback controls: a double-buffered user control with the fitness
    /// colour scale they share.
    /// </summary>
    public abstract class GP_FeedbackControl : UserControl
    {
        protected GP_FeedbackControl()
        {
            SetStyle(ControlStyles.UserPaint |
                     ControlStyles.AllPaintingInWmPaint |
                     ControlStyles.OptimizedDoubleBuffer |
                     ControlStyles.ResizeRedraw, true);
            BackColor = SystemColors.Window;
        }

        /// <summary>
        /// Colour of a fitness between min and max: grey for the worst, red for the best.
        /// </summary>
        protected static Color FitnessColour(double fitness, double min, double max)
        {
            double t = 0.5;
            if (max > min && !double.IsNaN(fitness)) t = (fitness - min) / (max - min);
            t = Math.Max(0.0, Math.Min(1.0, t));
            return Color.FromArgb((int)(150 + 105 * t), (int)(150 * (1 - t)), (int)(150 * (1 - t)));
        }

        /// <summary>
        /// The smallest and largest solver fitness (FitnessInternal) of the scored genomes.
        /// </summary>
        protected static bool FitnessRange(System.Collections.Generic.IEnumerable<GP_Genome> genomes, out double min, out double max)
        {
            min = double.MaxValue;
            max = double.MinValue;
            bool any = false;
            foreach (GP_Genome g in genomes)
            {
                if (g == null || !g.FitnessDefined) continue;
                min = Math.Min(min, g.FitnessInternal);
                max = Math.Max(max, g.FitnessInternal);
                any = true;
            }
            return any;
        }
    }
}
