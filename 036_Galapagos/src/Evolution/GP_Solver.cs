using System;
using System.Collections.Generic;

namespace Galapagos.Solvers.Evolution
{
    /// <summary>
    /// The evolutionary solver the editor runs: the generational solver of Galapagos.Solvers, which
    /// raises GenomeSolved for every genome it scores and breeds its founders with the initial boost.
    /// </summary>
    public class GP_Solver : Galapagos.Solvers.GP_Solver
    {
        private readonly GP_FitnessDelegate m_fitness;

        public event EventHandler<GP_GenomeSolvedEventArgs> GenomeSolved;

        public GP_Solver(GP_SolverSettings settings, GP_FitnessDelegate fitness, GP_AbortDelegate abort)
        {
            if (settings == null) throw new ArgumentNullException("settings");
            if (fitness == null) throw new ArgumentNullException("fitness");
            m_fitness = fitness;
            Settings = settings;
            AbortDelegate = abort;
            FitnessDelegate = ScoreGenome;
            Species = new GP_Species();
        }

        private void ScoreGenome(GP_Genome genome)
        {
            m_fitness(genome);
            EventHandler<GP_GenomeSolvedEventArgs> handler = GenomeSolved;
            if (handler != null)
            {
                handler(this, new GP_GenomeSolvedEventArgs(this, genome, Settings.RemapFitness(genome.Fitness)));
            }
        }

        /// <summary>
        /// Breeds the founder generation: SizeInitial × InitialBoost genomes spread around adam by
        /// deviation (in normalised gene units, 1 = anywhere in the range; adam itself is the first),
        /// scores them and keeps the fittest SizeInitial.
        /// </summary>
        public GP_ComputationResult CreateFounders(GP_Genome adam, double deviation)
        {
            if (adam == null) throw new ArgumentNullException("adam");
            Species.CreateFounderPopulation(adam, Settings.SizeInitial * Settings.InitialBoost, deviation);
            GP_Population founders = Species.Populations.MostRecent;
            GP_ComputationResult result = founders.ComputeFitness(FitnessDelegate, AbortDelegate, Settings);
            founders.RetainFittest(Settings.SizeInitial);
            return result;
        }

        /// <summary>
        /// The fitness statistics of every generation so far, oldest first.
        /// </summary>
        public List<IGP_FitnessStatistics> Statistics
        {
            get
            {
                List<IGP_FitnessStatistics> stats = new List<IGP_FitnessStatistics>(Species.Populations.Count);
                foreach (GP_Population population in Species.Populations)
                {
                    stats.Add(population.FitnessStatistics);
                }
                return stats;
            }
        }
    }
}
