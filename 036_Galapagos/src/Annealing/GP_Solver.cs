using System;
using System.Collections.Generic;

namespace Galapagos.Solvers.Annealing
{
    /// <summary>
    /// Simulated annealing on one genome at a time. A track starts hot (SA_InitialEnergy percent of
    /// every gene range) and cools by SA_EnergyDecay after every step; each step changes
    /// SA_DriftRate percent of the genes (at least one) by up to the temperature, keeps the change
    /// when it is fitter, and keeps a worse one with a chance that falls with the temperature.
    /// </summary>
    public class GP_Solver
    {
        /// <summary>
        /// A track ends once it has cooled below this temperature.
        /// </summary>
        public const double MinimumTemperature = 0.001;

        private readonly GP_SolverSettings m_settings;
        private readonly GP_FitnessDelegate m_fitness;
        private readonly GP_AbortDelegate m_abort;
        private readonly List<GP_Genome> m_track = new List<GP_Genome>();
        private double m_temperature;
        private GP_Genome m_best;
        private double m_fitness_min = double.NaN;
        private double m_fitness_max = double.NaN;

        public event EventHandler<GP_GenomeSolvedEventArgs> GenomeSolved;

        public GP_Solver(GP_SolverSettings settings, GP_FitnessDelegate fitness, GP_AbortDelegate abort)
        {
            if (settings == null) throw new ArgumentNullException("settings");
            if (fitness == null) throw new ArgumentNullException("fitness");
            m_settings = settings;
            m_fitness = fitness;
            m_abort = abort;
        }

        public GP_SolverSettings Settings
        {
            get { return m_settings; }
        }

        /// <summary>
        /// The temperature of the running track, as a fraction of the gene ranges (1 = 100%).
        /// </summary>
        public double CurrentTemperature
        {
            get { return m_temperature; }
        }

        /// <summary>
        /// The genomes the current track has held, one a step, oldest first.
        /// </summary>
        public List<GP_Genome> Track
        {
            get { return m_track; }
        }

        /// <summary>
        /// The fittest genome of all tracks so far, or null.
        /// </summary>
        public GP_Genome FittestGenome
        {
            get { return m_best; }
        }

        /// <summary>
        /// A copy of the bauplan with every gene anywhere in its range: the start of a new track.
        /// </summary>
        public static GP_Genome RandomGenome(GP_Genome bauplan)
        {
            GP_Genome genome = new GP_Genome(bauplan);
            genome.Fitness = double.NaN;
            genome.FitnessInternal = double.NaN;
            foreach (GP_Gene gene in genome)
            {
                gene.NormalisedValue = GP_Galapagos.RandomValue();
            }
            return genome;
        }

        /// <summary>
        /// Runs one track from start until it has cooled down (terminate), reached the fitness goal
        /// (complete) or the abort delegate asks it to stop (abort).
        /// </summary>
        public GP_SolverInstruction RunTrack(GP_Genome start)
        {
            if (start == null) throw new ArgumentNullException("start");
            if (start.Count == 0) throw new GP_Exception("Annealing cannot run on a genome without genes.");

            m_track.Clear();
            m_temperature = 0.01 * m_settings.SA_InitialEnergy;

            GP_Genome current = new GP_Genome(start);
            if (!current.FitnessDefined)
            {
                Score(current);
            }
            m_track.Add(current);

            while (true)
            {
                if (m_abort != null && m_abort())
                {
                    return GP_SolverInstruction.abort;
                }
                if (current.FitnessDefined && m_settings.AcceptableFitness(current.Fitness))
                {
                    return GP_SolverInstruction.complete;
                }
                if (m_temperature < MinimumTemperature)
                {
                    return GP_SolverInstruction.terminate;
                }

                GP_Genome candidate = Neighbour(current);
                Score(candidate);
                if (Accept(current, candidate))
                {
                    current = candidate;
                }
                m_track.Add(current);

                m_temperature *= m_settings.SA_EnergyDecay;
            }
        }

        private GP_Genome Neighbour(GP_Genome genome)
        {
            GP_Genome neighbour = new GP_Genome(genome);
            neighbour.Fitness = double.NaN;
            neighbour.FitnessInternal = double.NaN;
            neighbour.MotherId = genome.GenomeId;

            int count = (int)Math.Round(0.01 * m_settings.SA_DriftRate * neighbour.Count);
            count = Math.Max(count, 1);
            count = Math.Min(count, neighbour.Count);

            List<int> indices = new List<int>(neighbour.Count);
            for (int i = 0; i < neighbour.Count; i++) indices.Add(i);
            for (int i = 0; i < count; i++)
            {
                int pick = GP_Galapagos.RandomValue(i, indices.Count);
                int gene = indices[pick];
                indices[pick] = indices[i];
                indices[i] = gene;

                GP_Gene g = neighbour[gene];
                int before = g.Value;
                g.NormalisedValue += GP_Galapagos.RandomValue(-m_temperature, m_temperature);
                if (g.Value == before)
                {
                    // Too small a shift to change an integer gene: move it one tick instead.
                    g.Set(before + (GP_Galapagos.RandomBool() ? 1 : -1));
                }
            }
            neighbour.AddHistoryRecord(String.Format("Annealed at temperature {0:0.000}", m_temperature));
            return neighbour;
        }

        private bool Accept(GP_Genome current, GP_Genome candidate)
        {
            if (!candidate.FitnessDefined) return false;
            if (!current.FitnessDefined) return true;

            double delta = candidate.FitnessInternal - current.FitnessInternal;
            if (delta >= 0) return true;

            // A worse candidate is kept with the chance exp(-loss / temperature), the loss measured
            // against the spread of the fitness values met so far.
            double spread = m_fitness_max - m_fitness_min;
            if (!(spread > 0)) return false;
            double loss = -delta / spread;
            return GP_Galapagos.RandomValue() < Math.Exp(-loss / Math.Max(m_temperature, 1e-12));
        }

        private void Score(GP_Genome genome)
        {
            m_fitness(genome);
            genome.FitnessInternal = m_settings.RemapFitness(genome.Fitness);

            if (genome.FitnessDefined)
            {
                double f = genome.FitnessInternal;
                if (double.IsNaN(m_fitness_min) || f < m_fitness_min) m_fitness_min = f;
                if (double.IsNaN(m_fitness_max) || f > m_fitness_max) m_fitness_max = f;
                if (m_best == null || f > m_best.FitnessInternal) m_best = genome;
            }

            EventHandler<GP_GenomeSolvedEventArgs> handler = GenomeSolved;
            if (handler != null)
            {
                handler(this, new GP_GenomeSolvedEventArgs(this, genome, genome.FitnessInternal));
            }
        }
    }
}
