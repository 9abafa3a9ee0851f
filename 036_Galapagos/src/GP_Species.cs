using System;
using System.Collections.Generic;
using System.Text;

namespace Galapagos.Solvers
{
    /// <summary>
    /// General species class.
    /// </summary>
    public class GP_Species
    {
        #region Private Members
        /// <summary>
        /// Genome table for all unique genomes in this species.
        /// </summary>
        private GP_GenomeTable m_table = new GP_GenomeTable();
        /// <summary>
        /// Populations collection.
        /// </summary>
        private GP_PopulationList m_populations = new GP_PopulationList();
        #endregion

        #region Public Members
        /// <summary>
        /// Empty constructor.
        /// </summary>
        public GP_Species()
        {
        }

        #region Properties
        /// <summary>
        /// Gets the genome hasher.
        /// </summary>
        internal GP_GenomeTable GenomeTable
        {
            get
            {
                return m_table;
            }
        }
        /// <summary>
        /// Gets the populations collection.
        /// </summary>
        public GP_PopulationList Populations
        {
            get
            {
                return this.m_populations;
            }
        }
        /// <summary>
        /// Gets the fittest genome this species can muster - regardless of generation.
        /// </summary>
        public GP_Genome FittestGenome
        {
            get
            {
                // Genomes with no fitness are skipped; if none have one, the result is null.
                double fitness = double.MinValue;
                GP_Genome ftr = null;
                foreach (GP_Population pop in m_populations)
                    foreach (GP_Genome gen in pop)
                    {
                        if (!gen.FitnessDefined)
                            continue;
                        // improvement?
                        if (gen.FitnessInternal > fitness)
                        {
                            fitness = gen.FitnessInternal;
                            ftr = gen;
                        }
                    }
                return ftr;
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Tries to find a genome within the current member collection.
        /// </summary>
        /// <param name="genome">Genome instance to find.</param>
        /// <param name="generation">If found, receives the generation this genome can be found in.</param>
        /// <param name="index">If found, receives the index within the generation.</param>
        /// <returns>True, if the genome could be found. False otherwise.</returns>
        public bool Find(GP_Genome genome, out int generation, out int index)
        {
            // Lookup is by identifier, not by content, so an equal copy with a different
            // identifier is not found.
            return this.Find(genome.GenomeId, out generation, out index);
        }
        /// <summary>
        /// Tries to find a genome within the current member collection.
        /// </summary>
        /// <param name="id">Identifier to find.</param>
        /// <param name="generation">If found, receives the generation this genome can be found in.</param>
        /// <param name="index">If found, receives the index within the generation.</param>
        /// <returns>True, if the identifier could be found. False otherwise.</returns>
        public bool Find(Guid id, out int generation, out int index)
        {
            generation = -1;
            index = -1;

            // The first match wins, scanning generations from oldest to newest.
            for (int i = 0; i < m_populations.Count; i++)
            {
                for (int j = 0; j < m_populations[i].Count; j++)
                {
                    Guid id_f = m_populations[i][j].GenomeId;

                    if (id_f.Equals(id) == false)
                        continue;

                    generation = i;
                    index = j;

                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Creates a founder population.
        /// </summary>
        public void CreateFounderPopulation()
        {
            // clear all populations
            m_populations.Clear();
            // add one new, empty population
            m_populations.Add(new GP_Population(this));
        }
        /// <summary>
        /// Creates a founder population, using a source genome and genome count.
        /// </summary>
        /// <param name="bauplan">The source genome to use. This genome will be copied number-of-population times.</param>
        /// <param name="size">The amount of instances to create for the initial generation.</param>
        public void CreateFounderPopulation(GP_Genome bauplan, int size)
        {
            // A deviation of 1.0 means each founder after the first draws each gene anywhere in
            // the normalised range.
            CreateFounderPopulation(bauplan, size, 1.0);
        }
        /// <summary>
        /// Creates a founder population, using a source genome and genome count.
        /// </summary>
        /// <param name="bauplan">The source genome to use. This genome will be copied number-of-population times.</param>
        /// <param name="size">The amount of instances to create for the initial generation.</param>
        /// <param name="deviation">Additional optional deviation of the genes.</param>
        public void CreateFounderPopulation(GP_Genome bauplan, int size, double deviation)
        {
            deviation = Math.Min(deviation, 1.0);
            // Deviation is clamped to 0..1 as it is measured in normalised gene units.
            deviation = Math.Max(deviation, 0.0);

            // clear all populations
            this.m_populations.Clear();
            // add one new, empty population
            GP_Population pop = new GP_Population(this);

            // populate the genome distribution from the given bauplan
            for (int i = 0; i < size; i++)
            {
                // copy the genome
                GP_Genome gen = new GP_Genome(bauplan);

                // The first founder is kept as an exact copy of the bauplan, so the starting
                // design is always in the first generation.
                if (i > 0)
                {
                    // randomly mutate the genome a bit
                    for (int j = 0; j < gen.Count; j++)
                    {
                        double min = gen[j].NormalisedValue - deviation;
                        double max = gen[j].NormalisedValue + deviation;

                        // make sure these don't exceed the limits
                        min = Math.Max(min, 0.0);
                        // The window is clipped to 0..1; at value 0.9 with deviation 0.3 the draw
                        // comes from 0.6 to 1.0.
                        max = Math.Min(max, 1.0);

                        // get a new value
                        gen[j].NormalisedValue = GP_Galapagos.RandomValue(min, max);
                    }
                }

                // add it to the population
                pop.Add(gen);

                // make a record of this genome
                m_table.Contains(gen, true);
            }

            // store the population
            this.m_populations.Add(pop);
        }

        /// <summary>
        /// Creates a generic description of the current species settings.
        /// </summary>
        /// <returns>A string containing a description of the current settings.</returns>
        public string CreateDescription()
        {
            StringBuilder b = new StringBuilder();

            b.AppendLine("Galapagos Species Record");
            b.AppendLine("------------------------");
            b.AppendLine(String.Format("Created on: {0}  ({1})", DateTime.Now.ToLongDateString(), DateTime.Now.ToLongTimeString()));
            b.AppendLine();
            b.AppendLine();

            for (int i = 0; i < m_populations.Count; i++)
            {
                // Each generation is copied before sorting, so the report never reorders the live
                // population.
                List<GP_Genome> cgen = new List<GP_Genome>(this.m_populations[i]);
                // sort this list
                cgen.Sort();
                // After the reverse the list is ordered descending, so the fittest genomes come
                // first if genomes sort by ascending fitness.
                cgen.Reverse();

                b.AppendLine(String.Format("Generation {0}", i+1));
                b.AppendLine("{");

                b.AppendLine(String.Format("  Bio-Diversity: {0:0.000}", this.m_populations[i].BioDiversity));

                for (int j = 0; j < cgen.Count; j++)
                {
                    b.AppendLine(String.Format("  Genome[{0}], Fitness={1:0.00}, {2}", j, cgen[j].Fitness, cgen[j].GenomeDescription));
                    if (cgen[j].History != null)
                    {
                        b.AppendLine("  {");
                        foreach (string s in cgen[j].History)
                            b.AppendLine(string.Format("    Record: {0}", s));
                        b.AppendLine("  }");
                    }
                }

                b.AppendLine("}");
                b.AppendLine();
            }

            return b.ToString();
        }

        #endregion
        #endregion
    }
}
