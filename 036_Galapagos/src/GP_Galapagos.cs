using System;
using System.Drawing;
using System.Windows.Forms;

namespace Galapagos
{
    /// <summary>
    /// Shared services of the solver: one random number source for all algorithms, and the banner.
    /// </summary>
    public static class GP_Galapagos
    {
        private static readonly Random m_random = new Random();
        private static readonly object m_lock = new object();

        /// <summary>
        /// Gets the random number source that the algorithms share.
        /// </summary>
        public static Random Random
        {
            get { return m_random; }
        }

        /// <summary>
        /// Gets a random value in [0, 1).
        /// </summary>
        public static double RandomValue()
        {
            lock (m_lock) { return m_random.NextDouble(); }
        }
        /// <summary>
        /// Gets a random value in [min, max).
        /// </summary>
        public static double RandomValue(double min, double max)
        {
            return min + RandomValue() * (max - min);
        }
        /// <summary>
        /// Gets a random integer in [min, max), the upper bound exclusive.
        /// </summary>
        public static int RandomValue(int min, int max)
        {
            if (max <= min)
                return min;
            lock (m_lock) { return m_random.Next(min, max); }
        }
        /// <summary>
        /// Gets a random boolean, true and false equally likely.
        /// </summary>
        public static bool RandomBool()
        {
            return RandomValue() < 0.5;
        }

        /// <summary>
        /// Shows the solver's about banner over the given window.
        /// </summary>
        public static void DisplayBanner(IWin32Window owner)
        {
            string version = typeof(GP_Galapagos).Assembly.GetName().Version.ToString();
            MessageBox.Show(owner, String.Format("Galapagos evolutionary solver{0}Version {1}", Environment.NewLine, version),
                            "Galapagos", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}
