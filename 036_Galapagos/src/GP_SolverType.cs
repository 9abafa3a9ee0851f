namespace Galapagos.Solvers
{
    /// <summary>
    /// The solvers the editor can run on a genome.
    /// </summary>
    public enum GP_SolverType
    {
        /// <summary>
        /// Generational evolution of a population (Galapagos.Solvers.Evolution).
        /// </summary>
        Evolutionary = 0,
        /// <summary>
        /// Simulated annealing along tracks of single genomes (Galapagos.Solvers.Annealing).
        /// </summary>
        Annealing = 1,
    }
}
