using System;
using System.ComponentModel;
using System.Drawing;
using System.Xml;

namespace Galapagos.Solvers
{
    /// <summary>
    /// Defines various aspects of the evolution process, mostly related to mutations.
    /// </summary>
    public class GP_Mutation
    {
        #region Private Members
        /// <summary>
        /// (Private) mutation algorithm. See also <see cref="Algorithm"/>.
        /// </summary>
        private GP_MutationAlgorithm m_algorithm = GP_MutationAlgorithm.point;
        /// <summary>
        /// (Private) mutation frequency. See also <see cref="Frequency"/>.
        /// </summary>
        private int m_frequency = 25;
        /// <summary>
        /// (Private) mutation range. See also <see cref="PointRange"/>.
        /// </summary>
        private int m_point_range = 10;
        #endregion

        #region Public Members
        /// <summary>
        /// Empty constructor.
        /// </summary>
        public GP_Mutation()
        {
        }
        /// <summary>
        /// Maximum constructor.
        /// </summary>
        /// <param name="alg">Mutation algorithm to use.</param>
        /// <param name="freq">Mutation frequency to use.</param>
        /// <param name="point_range">Mutation range to use.</param>
        public GP_Mutation(GP_MutationAlgorithm alg, int freq, int point_range)
        {
            m_algorithm = alg;
            m_frequency = freq;
            m_point_range = point_range;
        }
        /// <summary>
        /// Copy constructor.
        /// </summary>
        /// <param name="other">Settings object to clone.</param>
        public GP_Mutation(GP_Mutation other)
        {
            m_algorithm = other.m_algorithm;
            m_frequency = other.m_frequency;
            m_point_range = other.m_point_range;
        }

        #region Public Properties
        /// <summary>
        /// Gets or sets the mutation algorithm used. Values: [point, reversal, deletion, amplification]
        /// </summary>
        [Category("Mutation"), DisplayName("Algorithm")]
        [Description("Gets or sets the algorithm to use during mutation.")]
        public GP_MutationAlgorithm Algorithm
        {
            get { return m_algorithm; }
            set { m_algorithm = value; }
        }
        /// <summary>
        /// Gets or sets the mutation frequency used.
        /// </summary>
        [Category("Mutation"), Description("Determines the frequency at which this mutation occurs. A frequency of 100 means about one in every hundred genes gets mutated."), DisplayName("Frequency")]
        public int Frequency
        {
            get { return m_frequency; }
            set
            {
                m_frequency = value;
                // Frequency is a divisor in the mutation chance 1/Frequency, so it is held at one
                // or more; a value of 1 mutates on every roll.
                m_frequency = Math.Max(m_frequency, 1);
            }
        }
        /// <summary>
        /// Gets or sets the mutation range used.
        /// </summary>
        [Category("Mutation"), DisplayName("Point Range"), Description("Determines the range over which point mutations are allowed to act. A range of 25 means the genes can be changed to up to a quarter of the gene limits.")]
        public int PointRange
        {
            get { return m_point_range; }
            set
            {
                m_point_range = value;
                // Point range is a percentage of the normalised gene span, held between 1 and 100.
                m_point_range = Math.Max(m_point_range, 1);
                m_point_range = Math.Min(m_point_range, 100);
            }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Mutates the provided genome by changing the gene values.
        /// </summary>
        /// <param name="genome">Genome to mutate.</param>
        /// <returns>The number of mutation cases handled.</returns>
        public int MutateGenome(GP_Genome genome)
        {
            // Only reached when Deserialize loads a zero or negative frequency, because the setter
            // never stores one.
            if (this.m_frequency <= 0)
                return 0;
            // With no genes there is nothing to pick, and the point method would draw an index
            // from an empty range.
            if (genome.Count == 0)
                return 0;

            switch (m_algorithm)
            {
                case GP_MutationAlgorithm.point:
                    return MutateGenome_Point(genome);
                case GP_MutationAlgorithm.reversal:
                    return this.MutateGenome_Reversal(genome);
                case GP_MutationAlgorithm.deletion:
                    return this.MutateGenome_Deletion(genome);
                case GP_MutationAlgorithm.amplification:
                    return this.MutateGenome_Amplification(genome);
            }
            // An algorithm value outside the known cases, such as one read from XML, mutates
            // nothing.
            return 0;
        }

        /// <summary>
        /// Serializes this instance to an XML writer.
        /// </summary>
        /// <param name="writer">Target writer to use.</param>
        public void Serialize(XmlWriter writer)
        {
            // The algorithm is written as its integer value, so reordering the enum changes what
            // saved files mean.
            writer.WriteElementString("mutation_algorithm", ((int)m_algorithm).ToString());
            writer.WriteElementString("mutation_pointrange", m_point_range.ToString());
            writer.WriteElementString("mutation_frequency", m_frequency.ToString());
        }
        /// <summary>
        /// Deserializes this instance from an XML node.
        /// </summary>
        /// <param name="node">Node to use as source.</param>
        public void Deserialize(XmlNode node)
        {
            // Used only when the element is missing; the value is cast without range checks, and
            // the properties' clamps are skipped for range and frequency.
            int alg = 1;
            GP_SolverSettings.ParseXmlInteger(node, "mutation_algorithm", ref alg);
            m_algorithm = (GP_MutationAlgorithm)alg;
            GP_SolverSettings.ParseXmlInteger(node, "mutation_pointrange", ref m_point_range);
            GP_SolverSettings.ParseXmlInteger(node, "mutation_frequency", ref m_frequency);
        }

        #endregion
        #endregion

        #region Private Methods
        /// <summary>
        /// (Private) point mutation method.
        /// </summary>
        /// <param name="genome">The target genome.</param>
        /// <returns>The number of mutation cases handled.</returns>
        private int MutateGenome_Point(GP_Genome genome)
        {
            // find a random gene to mutate
            double r = GP_Galapagos.RandomValue();
            // Point mutation changes at most one gene per call, with chance 1/Frequency; at 25
            // that is 4 percent.
            if (r > 1.0 / this.Frequency)
                return 0;

            // mutation takes place, so find a new index
            int cur = GP_Galapagos.RandomValue(0, genome.Count);
            // determine the possible mutation range
            // first calculate relative range
            double mut_range = 0.5 * ((double)this.PointRange * 0.01);
            // Mutation works on the normalised value so one range applies to every gene whatever
            // its limits.
            double value = genome[cur].NormalisedValue;
            // get another random number
            double nudge = GP_Galapagos.RandomValue();
            // turn this into the actual nudge amount
            nudge = mut_range * Math.Pow(nudge, 2.0);

            // calculate the new value for this gene
            double new_value = value;
            // should we increase or decrease?
            bool plus = GP_Galapagos.RandomBool();
            if (plus)
            {
                // Squaring the draw skews nudges towards small steps; at PointRange 10 the largest
                // step is 0.05 of the span.
                new_value += nudge;
            }
            else
            {
                new_value -= nudge;
            }

            // A zero nudge leaves the gene unchanged, so no history record is written and no
            // mutation is counted.
            if (new_value == value)
                return 0;

            // we've calculcated our new value so use it to update the genome
            genome[cur].NormalisedValue = new_value;

            genome.AddHistoryRecord(String.Format("Point Mutation at index {0}: {1:0.0###} -> {2:0.0###}", cur, value, new_value));

            return 1;
        }
        /// <summary>
        /// (Private) deletion mutation method.
        /// </summary>
        /// <param name="genome">The target genome.</param>
        /// <returns>The number of mutation cases handled.</returns>
        private int MutateGenome_Deletion(GP_Genome genome)
        {
            // The loop runs from the end so that RemoveAt never shifts a gene that has yet to be
            // visited.
            int mut_cnt = 0;
            // trace back through genome
            for (int i = genome.Count - 1; i >= 0; i--)
            {
                // find a random gene to mutate
                double r = GP_Galapagos.RandomValue();
                // don't mutate this one?
                if (r > 1.0 / this.Frequency)
                    continue;

                // delete the gene instead
                genome.RemoveAt(i);
                mut_cnt++;

                // The index is the position before removal; later records in this call refer to
                // lower positions only.
                genome.AddHistoryRecord(String.Format("Deletion Mutation at index {0}", i));
            }
            return mut_cnt;
        }
        /// <summary>
        /// (Private) reversal mutation method.
        /// </summary>
        /// <param name="genome">The target genome.</param>
        /// <returns>The number of mutation cases handled.</returns>
        private int MutateGenome_Reversal(GP_Genome genome)
        {
            // Each swap counts as two genes changed.
            int mut_cnt = 0;
            // trace through genome
            for (int i = 0; i < genome.Count - 1; i++)
            {
                // find a random gene to mutate
                double r = GP_Galapagos.RandomValue();
                // don't mutate this one?
                if (r > 1.0 / this.Frequency)
                    continue;

                // get the gene at i and i+1
                GP_Gene gene_b = genome[i];
                GP_Gene gene_s = genome[i + 1];

                // do a reverse swap
                genome[i] = gene_s;
                // Neighbouring genes swap, and the loop then moves to i+1, so one gene can travel
                // further than one place in a single pass.
                genome[i + 1] = gene_b;
                mut_cnt += 2;

                genome.AddHistoryRecord(String.Format("Reversal Mutation at indices {0} & {1}", i, (i+1)));
            }
            return mut_cnt;
        }
        /// <summary>
        /// (Private) amplification mutation method.
        /// </summary>
        /// <param name="genome">The target genome.</param>
        /// <returns>The number of mutation cases handled.</returns>
        private int MutateGenome_Amplification(GP_Genome genome)
        {
            // The count is re-read each pass because insertions make the genome grow.
            int mut_cnt = 0;
            // trace through genome
            for (int i = 0; true; i++)
            {
                // end of loop?
                if (i >= genome.Count)
                    break;

                // find a random gene to mutate
                double r = GP_Galapagos.RandomValue();
                // don't mutate this one?
                if (r > 1.0 / this.Frequency)
                    continue;

                // copy the gene at i
                GP_Gene gene = new GP_Gene(genome[i]);

                // do an insertion
                genome.Insert(i + 1, gene);
                // The copy is skipped so it cannot be copied again in the same pass and grow the
                // genome without limit.
                i++;
                mut_cnt++;

                // After the skip, i - 1 is the index of the gene that was copied.
                genome.AddHistoryRecord(String.Format("Amplification Mutation at index {0}", i - 1));
            }
            // done!

            return mut_cnt;
        }

        #endregion
    }
}
