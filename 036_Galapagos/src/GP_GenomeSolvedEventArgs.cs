using System;

namespace Galapagos.Solvers
{
    /// <summary>
    /// Raised by a solver each time it has computed the fitness of a genome.
    /// </summary>
    public class GP_GenomeSolvedEventArgs : EventArgs
    {
        private readonly object m_solver;
        private readonly GP_Genome m_genome;
        private readonly double m_mapped;

        public GP_GenomeSolvedEventArgs(object solver, GP_Genome genome, double mappedFitness)
        {
            m_solver = solver;
            m_genome = genome;
            m_mapped = mappedFitness;
        }

        /// <summary>
        /// The solver that computed the genome (an Evolution or an Annealing GP_Solver).
        /// </summary>
        public object Solver
        {
            get { return m_solver; }
        }

        public GP_Genome Genome
        {
            get { return m_genome; }
        }

        /// <summary>
        /// The fitness as the solver ranks it (larger is better whatever the target), not the
        /// genome's own Fitness.
        /// </summary>
        public double MappedFitness
        {
            get { return m_mapped; }
        }
    }
}
