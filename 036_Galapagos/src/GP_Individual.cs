namespace Galapagos.Solvers
{
    //-----------------------------------------------------------------------
    public enum GP_CouplingAlgorithm
    {
        /// <summary>
        /// Coupling used to generate offspring
        /// </summary>
        isotropic   = 0x0001,
        /// <summary>
        /// Only top N percent of population can mate
        /// </summary>
        exclusive   = 0x0002,
        /// <summary>
        /// Unbalanced coupling - bias factor used to determine probability of mating
        /// </summary>
        biased      = 0x0003,
    }
    //-----------------------------------------------------------------------
    public enum GP_MutationAlgorithm 
    {
        /// <summary>
        /// Randomly change the value of a gene
        /// </summary>
        point           = 0x00001,
        /// <summary>
        /// Randomly delete a gene from a genome, reducing count by one
        /// </summary>
        deletion        = 0x00002,
        /// <summary>
        /// Randomly select a gene from a genome, and clone it doubling the count
        /// </summary>
        amplification   = 0x00003,
        /// <summary>
        /// Randomly select a sub-sequence from a genome, and reverse that sub-sequence
        /// </summary>
        reversal        = 0x00004,
    }
    //-----------------------------------------------------------------------
    public enum GP_CoalescenceAlgorithm
    {
        /// <summary>
        /// Exchange sub-sequence between mother and father genomes
        /// </summary>
        crossover       = 0x00001,
        /// <summary>
        /// Create offspring by interpolation between equivalent genes in mother and father genomes
        /// </summary>
        interpolate     = 0x00002,
        /// <summary>
        /// Create offspring by applying preference to mother and father genes, proportional to fitness
        /// </summary>
        preference      = 0x00003,
    }
    //-----------------------------------------------------------------------
    /// <summary>
    /// Returned by computation functions to indicate how they ended
    /// </summary>
    public enum GP_ComputationResult
    {
        /// <summary>
        /// Indicates computation succeeeded (typically, found an acceptable genome)
        /// </summary>
        success = 0x0000,
        /// <summary>
        /// Indicates computation failed (typically, quit because the iteration limit was exceeded)
        /// </summary>
        failure = 0x0001,
        /// <summary>
        /// Indicates computation was aborted (typically, it was cancelled via some UI action)
        /// </summary>
        abort   = 0x0002,

    }
    //-----------------------------------------------------------------------
    /// <summary>
    /// Used to script the action of the GP_Solver, based on its convergence behaviour
    /// </summary>
    public enum GP_SolverInstruction
    {
        /// <summary>
        /// Stop computing - the abort delegate returned true
        /// </summary>
        abort       = 0x0000,
        /// <summary>
        /// Keep going
        /// </summary>
        @continue   = 0x0001,
        /// <summary>
        /// Stop computing - the fitness target is acceptable given the current threshold
        /// </summary>
        complete    = 0x0002,
        /// <summary>
        /// Stop computing - some terminating condition was met, e.g. fitness no longer converging,
        /// the size of the genome fell below the minimum allowable, the maximum number of experiments
        /// was reached...
        /// </summary>
        terminate   = 0x0003,
    }

    //-----------------------------------------------------------------------
    public interface IGP_FitnessStatistics
    {
        GP_Population Population { get; }
        int GenomesIncluded { get; }
        int GenomesIgnored { get; }
        double TotalFitness { get; }
        double MinimumFitness { get; }
        double MaximumFitness { get; }
        double AverageFitness { get; }
        double FitnessDeviation { get; }
        string FormatStatistics();
    }
}
