using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;

namespace Galapagos.Solvers
{
    /// <summary>
    /// A coupling object. Contains two elements, the mother and the father.
    /// </summary>
    public struct GP_Couple
    {
        #region Private Members
        /// <summary>
        /// Parents are kept as genome identifiers, not references, and are resolved later through
        /// Find.
        /// </summary>
        private Guid m_mother;
        private Guid m_father;
        #endregion

        #region Public Members
        /// <summary>
        /// Constructor based on genome identifiers.
        /// </summary>
        /// <param name="mother">Genome identifier for mother.</param>
        /// <param name="father">Genome identifier for father.</param>
        public GP_Couple(Guid mother, Guid father)
        {
            m_mother = mother;
            m_father = father;
        }
        /// <summary>
        /// Constructor based on genome references.
        /// </summary>
        /// <param name="mother">Genome reference for mother.</param>
        /// <param name="father">Genome reference for father.</param>
        public GP_Couple(GP_Genome mother, GP_Genome father)
        {
            if (mother == null)
                throw new ArgumentNullException("mother");

            if (father == null)
                throw new ArgumentNullException("father");

            m_mother = mother.GenomeId;
            m_father = father.GenomeId;
        }

        #region Properties
        /// <summary>
        /// Gets an invalid couple.
        /// </summary>
        public static GP_Couple Invalid
        {
            get
            {
                GP_Couple cpl;
                // An empty Guid on either side marks the couple as invalid; IsValid tests for
                // this.
                cpl.m_father = Guid.Empty;
                cpl.m_mother = Guid.Empty;
                return cpl;
            }
        }
        /// <summary>
        /// Determines whether this couple is valid.
        /// </summary>
        public bool IsValid
        {
            get
            {
                if (m_mother.Equals(Guid.Empty))
                    return false;
                if (m_father.Equals(Guid.Empty))
                    return false;
                return true;
            }
        }

        /// <summary>
        /// Gets or sets this couple's mother variable.
        /// </summary>
        public Guid Mother
        {
            get { return m_mother; }
            set { m_mother = value; }
        }
        /// <summary>
        /// Gets or sets this couple's father variable.
        /// </summary>
        public Guid Father
        {
            get { return m_father; }
            set { m_father = value; }
        }
        #endregion
        #endregion
    }

    /// <summary>
    /// Defines various aspects of the evolution process, mostly related to coupling and mixing.
    /// </summary>
    public class GP_Coupling
    {
        #region Private Members
        /// <summary>
        /// (Private) coupling algorithm. See also <see cref="Algorithm"/>.
        /// </summary>
        private GP_CouplingAlgorithm m_algorithm = GP_CouplingAlgorithm.biased;
        /// <summary>
        /// (Private) coupling bias. See also <see cref="Bias"/>.
        /// </summary>
        private int m_bias = 2;
        /// <summary>
        /// (Private) coupling inclusion. See also <see cref="InclusionFactor"/>.
        /// </summary>
        private int m_inclusion = 25;
        #endregion

        #region Public Members
        /// <summary>
        /// Empty constructor.
        /// </summary>
        public GP_Coupling()
        {
        }
        /// <summary>
        /// Minimal constructor.
        /// </summary>
        /// <param name="alg">Coupling algorithm to use.</param>
        /// <param name="bias">Coupling bias to use.</param>
        /// <param name="inclusion">Coupling inclusion to use.</param>
        public GP_Coupling(GP_CouplingAlgorithm alg, int bias, int inclusion)
        {
            m_algorithm = alg;
            m_bias = bias;
            m_inclusion = inclusion;
        }
        /// <summary>
        /// Copy constructor.
        /// </summary>
        /// <param name="other">Settings object to clone.</param>
        public GP_Coupling(GP_Coupling other)
        {
            m_algorithm = other.m_algorithm;
            m_bias = other.m_bias;
            m_inclusion = other.m_inclusion;
        }

        #region Public Properties
        /// <summary>
        /// Gets or sets the coupling algorithm used. Values: [isotropic, exclusive, biased]
        /// </summary>
        [Category("Coupling"), DisplayName("Algorithm")]
        [Description("Gets or sets the algorithm to use during coupling.")]
        public GP_CouplingAlgorithm Algorithm
        {
            get { return m_algorithm; }
            set { m_algorithm = value; }
        }
        /// <summary>
        /// Gets or sets the coupling bias factor used.
        /// </summary>
        [Category("Coupling"), DisplayName("Bias Factor"), Description("The bias factor determines to what extend a fitter individual has a higher chance of parenthood than a less fit individual. A factor of one indicates no bias, higher factors indicate stronger bias.")]
        public int Bias
        {
            get { return m_bias; }
            set
            {
                m_bias = value;
                // Bias is held between 1 and 10; at 1 biased selection is uniform.
                m_bias = Math.Max(m_bias, 1);
                m_bias = Math.Min(m_bias, 10);
            }
        }
        /// <summary>
        /// Gets or sets the coupling inclusion percentage used.
        /// </summary>
        [Category("Coupling"), DisplayName("Inclusion"), Description("The inclusion percentage determines the size the original population that makes the cut. Valid values range from 5% to 100%.")]
        public int InclusionFactor
        {
            get { return m_inclusion; }
            set
            {
                m_inclusion = value;
                m_inclusion = Math.Min(m_inclusion, 100);
                // Inclusion is held between 5 and 100 percent when set through the property;
                // Deserialize does not clamp it.
                m_inclusion = Math.Max(m_inclusion, 5);
            }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Creates a vector of couples for a population.
        /// </summary>
        /// <param name="population">Source population.</param>
        /// <param name="inbreeding">The inbreeding rate to apply.</param>
        /// <param name="amount">Amount of couples to produce.</param>
        /// <returns>A vector of couples.</returns>
        public List<GP_Couple> CreateCouples(IList<GP_Genome> population, int inbreeding, int amount)
        {
            switch (this.m_algorithm)
            {
                case GP_CouplingAlgorithm.isotropic:
                    return this.CreateCouples_Isotropic(population, inbreeding, amount);
                case GP_CouplingAlgorithm.exclusive:
                    return this.CreateCouples_Exclusive(population, inbreeding, amount);
                case GP_CouplingAlgorithm.biased:
                    return this.CreateCouples_Biased(population, inbreeding, amount);
            }
            // Unknown algorithm values give null rather than an empty list.
            return null;
        }

        /// <summary>
        /// Serializes this instance to an XML writer.
        /// </summary>
        /// <param name="writer">Target writer to use.</param>
        public void Serialize(XmlWriter writer)
        {
            writer.WriteElementString("coupling_algorithm", ((int)m_algorithm).ToString());
            writer.WriteElementString("coupling_bias", m_bias.ToString());
            writer.WriteElementString("coupling_inclusion", m_inclusion.ToString());
        }
        /// <summary>
        /// Deserializes this instance from an XML node.
        /// </summary>
        /// <param name="node">Node to use as source.</param>
        public void Deserialize(XmlNode node)
        {
            int alg = 3;
            GP_SolverSettings.ParseXmlInteger(node, "coupling_algorithm", ref alg);
            m_algorithm = (GP_CouplingAlgorithm)alg;
            GP_SolverSettings.ParseXmlInteger(node, "coupling_bias", ref m_bias);
            GP_SolverSettings.ParseXmlInteger(node, "coupling_inclusion", ref m_inclusion);
        }

        #endregion
        #endregion

        #region Private Methods
        /// <summary>
        /// (Private) isotropic coupling calculator. All individuals in the population have an equal chance of reproduction.
        /// </summary>
        /// <param name="population">Source population.</param>
        /// <param name="inbreeding">The inbreeding rate to apply.</param>
        /// <param name="amount">Amount of couples to produce.</param>
        /// <returns>A vector of couples.</returns>
        private List<GP_Couple> CreateCouples_Isotropic(IList<GP_Genome> population, int inbreeding, int amount)
        {
            // An empty population gives null, not an empty list.
            if (population.Count == 0)
                return null;

            List<GP_Couple> cpl = new List<GP_Couple>(amount);
            // The loop only ends once amount valid couples exist; FindMate returns an invalid
            // couple only for an empty population, so this never spins on a non-empty one.
            while (true)
            {
                // stop if we need no more couples
                if (cpl.Count >= amount)
                    break;

                // first, select one random individual
                int idx = GP_Galapagos.RandomValue(0, population.Count);

                // now, find it a mate using relatedness and fitness
                GP_Couple mate_cpl = this.FindMate(population, idx, inbreeding);
                // make sure this is ok
                if (mate_cpl.IsValid)
                {
                    // and store it
                    cpl.Add(mate_cpl);
                }
            }
            return cpl;
        }
        /// <summary>
        /// (Private) exclusive coupling calculator. Drops a percentage of unfit invidivuals from the wombs.
        /// </summary>
        /// <param name="population">Source population.</param>
        /// <param name="inbreeding">The inbreeding rate to apply.</param>
        /// <param name="amount">Amount of couples to produce.</param>
        /// <returns>A vector of couples.</returns>
        private List<GP_Couple> CreateCouples_Exclusive(IList<GP_Genome> population, int inbreeding, int amount)
        {
            if (population.Count == 0)
                return null;
            // With two or fewer genomes there is nothing to exclude, so every genome is used.
            if (population.Count <= 2)
                return CreateCouples_Isotropic(population, inbreeding, amount);

            // calculate the exclusion amount - either the target size or the size of the smallest set
            int excl = Convert.ToInt32(population.Count * (100 - this.InclusionFactor) * 0.01);
            // At least two genomes stay after trimming so FindMate still has a candidate to pair.
            excl = Math.Min(excl, population.Count-2);
            excl = Math.Max(excl, 0);

            // copy the original list - since we don't want to modify it, right?
            List<GP_Genome> copy = new List<GP_Genome>();
            // The caller's population is copied so sorting and trimming leave its order unchanged.
            copy.AddRange(population);
            // sort this list
            copy.Sort();
            // and remove the first n entries
            copy.RemoveRange(0, excl);

            // now generate the actual couples
            List<GP_Couple> cpl = new List<GP_Couple>(amount);
            while (true)
            {
                // stop if we need no more couples
                if (cpl.Count >= amount)
                    break;

                // first, select one random individual
                int idx = GP_Galapagos.RandomValue(0, copy.Count);

                // now, find it a mate using relatedness and fitness
                GP_Couple mate_cpl = this.FindMate(copy, idx, inbreeding);
                // make sure this is ok
                if (mate_cpl.IsValid)
                {
                    // and store it
                    cpl.Add(mate_cpl);
                }
            }
            return cpl;
        }
        /// <summary>
        /// (Private) biased coupling calculator. Invidiuals have a chance of reproduction that is based on their fitness - the higher, the more likely.
        /// </summary>
        /// <param name="population">Source population.</param>
        /// <param name="inbreeding">The inbreeding rate to apply.</param>
        /// <param name="amount">Amount of couples to produce.</param>
        /// <returns>A vector of couples.</returns>
        private List<GP_Couple> CreateCouples_Biased(IList<GP_Genome> population, int inbreeding, int amount)
        {
            if (population.Count == 0)
                return null;
            if (population.Count <= 2)
                return CreateCouples_Isotropic(population, inbreeding, amount);

            // copy the original list - since we don't want to modify it, right?
            List<GP_Genome> copy = new List<GP_Genome>();
            copy.AddRange(population);
            // sort this list
            copy.Sort();

            // now generate the actual couples
            List<GP_Couple> cpl = new List<GP_Couple>(amount);
            while (true)
            {
                // stop if we need no more couples
                if (cpl.Count >= amount)
                    break;

                // first, select one random individual
                double value = GP_Galapagos.RandomValue(0.0, 1.0);
                // adjust for bias
                value = Math.Pow(value, 1.0 / this.m_bias);
                // turn this into an index
                int idx = (int)(value * copy.Count);
                // Both clamps keep the index valid even when the draw returns exactly 1.0.
                idx = Math.Max(idx, 0);
                idx = Math.Min(idx, copy.Count - 1);

                // now, find it a mate using relatedness and fitness
                GP_Couple mate_cpl = this.FindMate(copy, idx, inbreeding);
                // make sure this is ok
                if (mate_cpl.IsValid)
                {
                    // and store it
                    cpl.Add(mate_cpl);
                }
            }
            return cpl;
        }
        /// <summary>
        /// (Private) returns two random indices.
        /// </summary>
        /// <param name="max">Source population size.</param>
        /// <param name="index0">First return index.</param>
        /// <param name="index1">Second return index.</param>
        protected void RandomIndices(int max, out int index0, out int index1)
        {
            // With no population both indices are zero; callers must check the size themselves.
            if (max <= 0)
            {
                index0 = 0;
                index1 = 0;
                return;
            }

            // With a single member this returns index 1, which lies outside a one-entry range.
            if (max == 1)
            {
                if (GP_Galapagos.Random.NextDouble() < 0.5)
                {
                    index0 = 0;
                    index1 = 1;
                }
                else
                {
                    index0 = 1;
                    index1 = 0;
                }
                return;
            }

            index0 = GP_Galapagos.Random.Next(0, max);
            index1 = GP_Galapagos.Random.Next(0, max);
            // Draws repeat through recursion until the two indices differ, which needs max of at
            // least two.
            if (index0 == index1)
                this.RandomIndices(max, out index0, out index1);
        }

        /// <summary>
        /// (Private) Returns a mate for the specified index in the provided population.
        /// </summary>
        /// <param name="population">Source population to pick a mate from.</param>
        /// <param name="mate_index">Index of the invidual to find a mate for.</param>
        /// <param name="inbreeding">The inbreeding rate to apply.</param>
        /// <returns>A couple, containing the mother and her man, or GP_Couple.Invalid if no suitable mate was found.</returns>
        protected GP_Couple FindMate(IList<GP_Genome> population, int mate_index, int inbreeding)
        {
            // randomly disrupt inbreeding
            if (GP_Galapagos.RandomValue() < 0.02)
            {
                // In about 2 percent of calls a high inbreeding rate of 85 or more replaces the
                // given one.
                inbreeding = GP_Galapagos.RandomValue(85, 100);
            }

            // don't ask for mates with an empty population
            if (population.Count == 0)
                return GP_Couple.Invalid;
            // if there is only one mate, we return a member of the one-member clan
            if (population.Count == 1)
                return new GP_Couple(population[0], population[0]);
            // if there are two members, we return them, since there is no other mate
            if (population.Count == 2)
                return new GP_Couple(population[0], population[1]);
            
            // try to get a spouse for this index

            // prepare - array of distances (compared to our candidate)
            // and a map array to track the indices
            double[] distances = new double[population.Count];
            // Distances are sorted in place, so this array keeps track of which population index
            // each sorted slot belongs to.
            int[] vec_idx = new int[population.Count];
            // find out the relatedness of the candidates
            for (int i = 0; i < population.Count; i++)
            {
                // calculate relatedness
                double r = double.MinValue;
                // The individual itself gets the lowest distance so it sorts to slot 0, and kidl's
                // minimum of 1 keeps it from pairing with itself.
                if (i != mate_index)
                {
                    // only consider mates with a defined fitness
                    if (population[i].FitnessDefined)
                    {
                        // our relationship is defined as the genetic distance to the mate
                        r = population[mate_index].Distance(population[i]);
                    }
                    else
                    {
                        // invalid mate
                        r = double.MaxValue;
                    }
                }

                // store distance and index
                vec_idx[i] = i;
                // Genomes with no fitness sort to the far end with the largest distance.
                distances[i] = r;
            }

            // sort vectors by distance
            Array.Sort(distances, vec_idx);

            // Maps inbreeding to a band centre; 0 gives 0.5 and 100 gives 0.0, so high inbreeding
            // picks mates nearer in genes.
            double b = 0.01 * ((-inbreeding * 0.5) + 50);
            // The window is ±20 percent of the sorted candidates; with 10 candidates and
            // inbreeding 0 it covers slots 3 to 6.
            int kidl = (int)((b - 0.20) * distances.Length);
            int kidh = (int)((b + 0.20) * distances.Length);

            kidl = Math.Max(kidl, 1);
            kidl = Math.Min(kidl, population.Count - 1);

            kidh = Math.Max(kidh, 1);
            // The upper bound may equal Count, which fits an exclusive upper bound in RandomValue.
            kidh = Math.Min(kidh, population.Count);

            int kid = GP_Galapagos.RandomValue(kidl, kidh);

            int ki;
            // The loop only runs while ki is 0, and kid is at least 1, so it does not change the
            // chosen slot.
            for (ki = kid; ki == 0; ki--)
            {
                kid = ki;

                if (population[vec_idx[ki]].FitnessDefined == true)
                    break;
            }

            // return a couple using the original index as the mother and the 
            // determined kid as her man
            return new GP_Couple(population[mate_index], population[vec_idx[kid]]);
        }

        #endregion
    }
}
