using System;
using Galapagos.Solvers;

namespace Galapagos.GUI
{
    /// <summary>
    /// Tells which genome a feedback control has selected (null when none).
    /// </summary>
    public class GP_GenomeEventArgs : EventArgs
    {
        private readonly GP_Genome m_genome;

        public GP_GenomeEventArgs(GP_Genome genome)
        {
            m_genome = genome;
        }

        public GP_Genome SelectedGenome
        {
            get { return m_genome; }
        }
    }
}
