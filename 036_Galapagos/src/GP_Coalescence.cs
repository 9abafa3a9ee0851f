using System;
using System.ComponentModel;
using System.Xml;

namespace Galapagos.Solvers
{
    /// <summary>
    /// Defines how two parent genomes are combined into one offspring genome.
    /// </summary>
    public class GP_Coalescence
    {
        private GP_CoalescenceAlgorithm m_algorithm = GP_CoalescenceAlgorithm.crossover;
        private int m_frequency = 50;

        public GP_Coalescence()
        {
        }
        public GP_Coalescence(GP_CoalescenceAlgorithm alg, int freq)
        {
            m_algorithm = alg;
            Frequency = freq;
        }
        public GP_Coalescence(GP_Coalescence other)
        {
            m_algorithm = other.m_algorithm;
            m_frequency = other.m_frequency;
        }

        /// <summary>
        /// Gets or sets the coalescence algorithm used. Values: [crossover, interpolate, preference]
        /// </summary>
        [Category("Coalescence"), DisplayName("Algorithm")]
        [Description("Gets or sets the algorithm to use during coalescence.")]
        public GP_CoalescenceAlgorithm Algorithm
        {
            get { return m_algorithm; }
            set { m_algorithm = value; }
        }
        /// <summary>
        /// Gets or sets the coalescence frequency: the percentage of genes taken by the algorithm, the rest
        /// coming from the mother as they are.
        /// </summary>
        [Category("Coalescence"), DisplayName("Frequency")]
        [Description("Determines the percentage of genes that take part in the coalescence.")]
        public int Frequency
        {
            get { return m_frequency; }
            set { m_frequency = Math.Min(Math.Max(value, 1), 100); }
        }

        /// <summary>
        /// Creates an offspring genome from a mother and a father genome.
        /// </summary>
        /// <returns>The offspring, or null when the parents hold no genes to combine.</returns>
        public GP_Genome Coalesce(GP_Genome mother, GP_Genome father)
        {
            if (mother == null || father == null)
                return null;
            int count = Math.Min(mother.Count, father.Count);
            if (count == 0)
                return null;

            GP_Genome child = new GP_Genome();
            child.MotherId = mother.GenomeId;
            child.FatherId = father.GenomeId;

            switch (m_algorithm)
            {
                case GP_CoalescenceAlgorithm.crossover:
                    // Genes up to a random cut come from the mother, the rest from the father.
                    int cut = GP_Galapagos.RandomValue(0, count + 1);
                    for (int i = 0; i < count; i++)
                        child.Add(new GP_Gene(i < cut ? mother[i] : father[i]));
                    child.AddHistoryRecord(String.Format("Crossover Coalescence at index {0}", cut));
                    break;
                case GP_CoalescenceAlgorithm.interpolate:
                    for (int i = 0; i < count; i++)
                    {
                        if (GP_Galapagos.RandomValue() * 100.0 < m_frequency)
                            child.Add(GP_Gene.Interpolate(mother[i], father[i], GP_Galapagos.RandomValue()));
                        else
                            child.Add(new GP_Gene(mother[i]));
                    }
                    child.AddHistoryRecord("Interpolation Coalescence");
                    break;
                case GP_CoalescenceAlgorithm.preference:
                    // The fitter parent is preferred, in proportion to its share of both fitnesses.
                    double factor = 0.5;
                    if (mother.FitnessDefined && father.FitnessDefined)
                    {
                        double m = Math.Abs(mother.FitnessInternal);
                        double f = Math.Abs(father.FitnessInternal);
                        if (m + f > 0.0)
                            factor = f / (m + f);
                    }
                    for (int i = 0; i < count; i++)
                    {
                        if (GP_Galapagos.RandomValue() * 100.0 < m_frequency)
                            child.Add(new GP_Gene(GP_Galapagos.RandomValue() < factor ? father[i] : mother[i]));
                        else
                            child.Add(new GP_Gene(mother[i]));
                    }
                    child.AddHistoryRecord(String.Format("Preference Coalescence ({0:0.00})", factor));
                    break;
                default:
                    return null;
            }
            return child;
        }

        public void Serialize(XmlWriter writer)
        {
            writer.WriteElementString("coalescence_algorithm", ((int)m_algorithm).ToString());
            writer.WriteElementString("coalescence_frequency", m_frequency.ToString());
        }
        public void Deserialize(XmlNode node)
        {
            int alg = 1;
            GP_SolverSettings.ParseXmlInteger(node, "coalescence_algorithm", ref alg);
            m_algorithm = (GP_CoalescenceAlgorithm)alg;
            GP_SolverSettings.ParseXmlInteger(node, "coalescence_frequency", ref m_frequency);
        }
    }
}
