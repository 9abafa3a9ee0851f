/*
 * Holds every tunable of the solver and converts it to and from an XML string: population sizes
 * and limits, the fitness target and threshold, runtime and annealing values, and the coupling,
 * mutation and coalescence lists. Default builds a complete new instance on each read. The copy
 * constructor rebuilds every list entry, and Deserialize starts from a fresh default before
 * reading the XML. Public setters clamp most inputs, but Default, the copy constructor and
 * Deserialize write the fields directly. The target decides the search direction in
 * AcceptableFitness and RemapFitness. Positive infinity or MaxValue means maximise, negative
 * infinity or MinValue means minimise, and any other value means approach that number.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Threading;
using System.Globalization;

//---------------------------------------------------------------------------------------------

namespace Galapagos.Solvers
{
    //---------------------------------------------------------------------------------------------
    public class GP_SolverSettings 
    {
        /// <summary>
        /// The properties below clamp these values: InitialBoost to 1..100, SizeInitial,
        /// SizeMinimum and FruitlessLimit to at least 2, GenerationLimit to at least 1, and
        /// InbreedingFactor to -100..100. Fields written directly skip those bounds.
        /// </summary>
        private int m_initial_boost;
        private int m_size_initial;
        private int m_size_minimum;
        private int m_maintain;
        private int m_inbreeding;
        private int m_fruitless_limit;
        private int m_generation_limit;
        /// <summary>
        /// m_target picks the direction tested by AcceptableFitness. A NaN m_threshold means no
        /// threshold, so with an infinite target no fitness ever counts as acceptable.
        /// </summary>
        private double m_target;
        private double m_threshold;
        /// <summary>
        /// Which solver the editor starts: the evolutionary one or simulated annealing.
        /// </summary>
        private GP_SolverType m_solver = GP_SolverType.Evolutionary;
        /// <summary>
        /// This field and m_solver have initializers, so a parameterless instance already has a
        /// 12-hour limit; the other numeric fields stay 0 until Default, a setter or Deserialize
        /// fills them.
        /// </summary>
        private TimeSpan m_runtime_limit = new TimeSpan(12, 0, 0);
        private bool m_use_runtime_limit;
        /// <summary>
        /// Starting temperature of every annealing track, as a percentage of the gene ranges.
        /// </summary>
        private int m_sa_energy;
        /// <summary>
        /// Factor the annealing temperature is multiplied with after each step.
        /// </summary>
        private double m_sa_decay;
        /// <summary>
        /// Percentage of the genes that change in each annealing step (at least one does).
        /// </summary>
        private int m_sa_drift;
        //---------------------------------------------------------------------------------------------
        private List<GP_Coupling   > m_coupling    = new List<GP_Coupling   >();
        /// <summary>
        /// The initializers give a parameterless instance empty lists. GP_Solver.Evolve throws if
        /// Coupling or Coalescence is empty, so such an instance must be filled before use.
        /// </summary>
        private List<GP_Mutation   > m_mutations   = new List<GP_Mutation   >();
        private List<GP_Coalescence> m_coalescence = new List<GP_Coalescence>();
        //---------------------------------------------------------------------------------------------
        public GP_SolverSettings()
        {
        }
        //---------------------------------------------------------------------------------------------
        public GP_SolverSettings( GP_SolverSettings other )
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            // Scalars are copied field to field, so out-of-range values in the source are carried
            // over unchanged rather than re-clamped.
            m_initial_boost    = other.m_initial_boost   ;
            m_size_initial     = other.m_size_initial    ;
            m_size_minimum     = other.m_size_minimum    ;
            m_inbreeding       = other.m_inbreeding      ;
            m_maintain         = other.m_maintain        ;
            m_target           = other.m_target          ;
            m_threshold        = other.m_threshold       ;
            m_fruitless_limit  = other.m_fruitless_limit ;
            m_generation_limit = other.m_generation_limit;
            m_solver           = other.m_solver;
            m_runtime_limit    = other.m_runtime_limit;
            m_use_runtime_limit = other.m_use_runtime_limit;
            m_sa_energy        = other.m_sa_energy;
            m_sa_decay         = other.m_sa_decay;
            m_sa_drift         = other.m_sa_drift;
            // The lists are cleared and refilled with new entries built from each source entry, so
            // adding or removing entries on either object does not affect the other.
            m_coupling   .Clear();
            m_mutations  .Clear();
            m_coalescence.Clear();
            foreach( GP_Coupling each in other.m_coupling )
            {
                m_coupling.Add( new GP_Coupling( each ) );
            }
            foreach (GP_Mutation each in other.m_mutations)
            {
                m_mutations.Add( new GP_Mutation( each ) );
            }
            foreach (GP_Coalescence each in other.m_coalescence)
            {
                m_coalescence.Add( new GP_Coalescence( each ) );
            }
        }
        //---------------------------------------------------------------------------------------------
        public static GP_SolverSettings Default
        {
            get
            {
                // A new object is built on every read, so callers may modify it freely. With
                // target +∞ and a NaN threshold, AcceptableFitness is always false, and Evolve can
                // then only return terminate or continue.
                GP_SolverSettings retval         = new GP_SolverSettings();
                retval.m_initial_boost           = 2;
                retval.m_size_initial            = 50;
                retval.m_size_minimum            = 20;
                retval.m_inbreeding              = 75;
                retval.m_maintain                = 5;
                retval.m_fruitless_limit         = 20;
                retval.m_generation_limit        = 1000;
                retval.m_target                  = double.PositiveInfinity;
                retval.m_threshold               = double.NaN;
                retval.m_sa_energy               = 100;
                retval.m_sa_decay                = 0.95;
                retval.m_sa_drift                = 25;
                retval.m_coupling                = new List<GP_Coupling   >();
                // With the default SizeInitial of 50, the solver asks these three coupling entries
                // for 16, 16 and 18 couples. The three coalescence entries below are used per
                // couple in the order preference, interpolate, crossover.
                retval.m_coupling   .Add( new GP_Coupling   ( GP_CouplingAlgorithm  .biased       , 2, 10 ) );
                retval.m_coupling   .Add( new GP_Coupling   ( GP_CouplingAlgorithm  .biased       , 5, 10 ) );
                retval.m_coupling   .Add( new GP_Coupling   ( GP_CouplingAlgorithm  .isotropic     , 1,  0 ) );
                retval.m_mutations               = new List<GP_Mutation   >();
                retval.m_mutations  .Add( new GP_Mutation   ( GP_MutationAlgorithm.point           , 5, 1  ) );
                retval.m_mutations  .Add( new GP_Mutation   ( GP_MutationAlgorithm.point           , 15, 10) );
                retval.m_mutations  .Add( new GP_Mutation   ( GP_MutationAlgorithm.point           , 30, 25) );
                retval.m_mutations  .Add( new GP_Mutation   ( GP_MutationAlgorithm.point           , 60, 100 ) );
                retval.m_coalescence             = new List<GP_Coalescence>();
                retval.m_coalescence.Add( new GP_Coalescence( GP_CoalescenceAlgorithm.preference   , 80) );
                retval.m_coalescence.Add( new GP_Coalescence( GP_CoalescenceAlgorithm.interpolate  , 50) );
                retval.m_coalescence.Add( new GP_Coalescence( GP_CoalescenceAlgorithm.crossover    , 50) );
                return retval;
            }
        }
        //---------------------------------------------------------------------------------------------
        public int InitialBoost
        {
            get { return m_initial_boost; }
            set
            {
                m_initial_boost = value;
                // Max then Min keeps any input in 1..100: 0 becomes 1 and 250 becomes 100.
                m_initial_boost = Math.Max( m_initial_boost,   1);
                m_initial_boost = Math.Min( m_initial_boost, 100);
            }
        }
        //---------------------------------------------------------------------------------------------
        public int SizeInitial
        {
            get { return m_size_initial; }
            set 
            { 
                m_size_initial = value;
                // Only a lower bound of 2 applies; there is no upper limit on the generation size.
                m_size_initial = Math.Max( m_size_initial, 2);
            }
        }
        //---------------------------------------------------------------------------------------------
        public int SizeMinimum
        {
            get { return m_size_minimum; }
            set
            {
                m_size_minimum = value;
                m_size_minimum = Math.Max(m_size_minimum, 2);
            }
        }
        //---------------------------------------------------------------------------------------------
        public int GenerationLimit
        {
            get { return m_generation_limit; }
            set
            {
                m_generation_limit = value;
                // Evolve compares the history count against this after adding a generation, so the
                // smallest value of 1 stops the run after one call.
                m_generation_limit = Math.Max(m_generation_limit, 1);
            }
        }
        //---------------------------------------------------------------------------------------------
        public int FruitlessLimit
        {
            get { return m_fruitless_limit; }
            set
            {
                m_fruitless_limit = value;
                // Evolve needs more than FruitlessLimit stored populations before its stagnation
                // test can look back that far.
                m_fruitless_limit = Math.Max(m_fruitless_limit, 2);
            }
        }
        //---------------------------------------------------------------------------------------------
        public double Target
        {
            get { return m_target; }
            set { m_target = value; }
        }
        //---------------------------------------------------------------------------------------------
        public double Threshold
        {
            get { return m_threshold; }
            set { m_threshold = value; }
        }
        //---------------------------------------------------------------------------------------------
        public bool InfiniteTarget
        {
            get
            {
                // MaxValue and MinValue count as infinite targets, matching how AcceptableFitness
                // and RemapFitness treat them.
                if (double.IsPositiveInfinity( m_target )) return true;
                if (double.IsNegativeInfinity( m_target )) return true;
                if (m_target == double.MaxValue) return true;
                if (m_target == double.MinValue) return true;
                return false;
            }
        }
        //---------------------------------------------------------------------------------------------
        internal bool AcceptableFitness( double fitness )
        {
            // Maximising: acceptable once fitness >= threshold, so threshold 95 accepts 96.
            // Minimising: acceptable once fitness <= threshold. A NaN fitness fails every
            // comparison and is never acceptable.
            if (double.IsPositiveInfinity( m_target ) || (m_target == double.MaxValue))
            {
                if (double.IsNaN(m_threshold))
                {
                    return false;
                }
                return fitness >= m_threshold;
            }
            if (double.IsNegativeInfinity(m_target) || (m_target == double.MinValue))
            {
                if (double.IsNaN(m_threshold))
                {
                    return false;
                }
                return fitness <= m_threshold;
            }
            // For a finite target the difference must be under 1e-16. For any target of magnitude
            // 0.5 or more, neighbouring doubles are further apart than that, so only exact
            // equality passes.
            return Math.Abs( fitness - m_target ) < 1e-16;
        }
        //---------------------------------------------------------------------------------------------
        internal double RemapFitness(double fitness)
        {
            // Converts fitness to a larger-is-better score. Maximising leaves it unchanged and
            // minimising negates it. A finite target gives the negative distance, so target 10
            // with fitness 7 or 13 scores -3. NaN stays NaN.
            if (double.IsNaN( fitness ))
            {
                return double.NaN;
            }
            if (double.IsPositiveInfinity(m_target) || (m_target == double.MaxValue))
            {
                return fitness;
            }
            if (double.IsNegativeInfinity(m_target) || (m_target == double.MinValue))
            {
                return -fitness;
            }
            return -Math.Abs( m_target - fitness ); 
        }
        //---------------------------------------------------------------------------------------------
        public int MaintainPercentage
        {
            // Stored without clamping, unlike the neighbouring settings; the solver passes it to
            // HarvestFittest.
            get { return m_maintain; }
            set 
            { 
                m_maintain = value;
            }
        }
        //---------------------------------------------------------------------------------------------
        public int InbreedingFactor
        {
            get { return m_inbreeding; }
            set 
            { 
                // The clamped value is handed to each coupling entry's CreateCouples by the
                // solver.
                m_inbreeding = value;
                m_inbreeding = Math.Max( m_inbreeding, -100);
                m_inbreeding = Math.Min( m_inbreeding, 100);
            }
        }
        //---------------------------------------------------------------------------------------------
        public List<GP_Coupling> Coupling
        {
            // Returns the live list, so callers edit the settings' own entries directly; Mutations
            // and Coalescence behave the same way.
            get { return m_coupling; }
        }
        //---------------------------------------------------------------------------------------------
        // The editor's names of the evolutionary settings above.
        public int GA_InitialBoost       { get { return InitialBoost; }       set { InitialBoost = value; } }
        /// <summary>
        /// These aliases call the clamping properties, so setting GA_InitialSize to 1 stores 2.
        /// GA_Coupling returns the same list object as Coupling.
        /// </summary>
        public int GA_InitialSize        { get { return SizeInitial; }        set { SizeInitial = value; } }
        public int GA_MinimumSize        { get { return SizeMinimum; }        set { SizeMinimum = value; } }
        public int GA_FruitlessLimit     { get { return FruitlessLimit; }     set { FruitlessLimit = value; } }
        public int GA_MaintainPercentage { get { return MaintainPercentage; } set { MaintainPercentage = value; } }
        public int GA_InbreedingFactor   { get { return InbreedingFactor; }   set { InbreedingFactor = value; } }
        public List<GP_Coupling> GA_Coupling { get { return m_coupling; } }
        //---------------------------------------------------------------------------------------------
        public GP_SolverType Solver
        {
            get { return m_solver; }
            set { m_solver = value; }
        }
        //---------------------------------------------------------------------------------------------
        public TimeSpan RuntimeLimit
        {
            get { return m_runtime_limit; }
            set { m_runtime_limit = value; }
        }
        //---------------------------------------------------------------------------------------------
        public bool UseRuntimeLimit
        {
            get { return m_use_runtime_limit; }
            set { m_use_runtime_limit = value; }
        }
        //---------------------------------------------------------------------------------------------
        public int SA_InitialEnergy
        {
            get { return m_sa_energy; }
            // Clamped in a single expression to 0..100, so 150 becomes 100 and -5 becomes 0.
            set { m_sa_energy = Math.Max(0, Math.Min(100, value)); }
        }
        //---------------------------------------------------------------------------------------------
        public double SA_EnergyDecay
        {
            get { return m_sa_decay; }
            // The decay factor is stored as given, with no range check.
            set { m_sa_decay = value; }
        }
        //---------------------------------------------------------------------------------------------
        public int SA_DriftRate
        {
            get { return m_sa_drift; }
            // Clamped to 0..100 in the same way as SA_InitialEnergy.
            set { m_sa_drift = Math.Max(0, Math.Min(100, value)); }
        }
        //---------------------------------------------------------------------------------------------
        public List<GP_Mutation> Mutations
        {
            get { return m_mutations; }
        }
        //---------------------------------------------------------------------------------------------
        public List<GP_Coalescence> Coalescence
        {
            get { return m_coalescence; }
        }
        //----------------------------------------------------------------------------

        public string Serialize() 
        { 
            // While writing, the thread culture is switched to invariant so numbers use '.' as the
            // decimal separator. Doubles use the round-trip R format, so values such as Infinity
            // and NaN for target and threshold read back exactly. The original culture is restored
            // after the writer closes.
            try
            {
                CultureInfo initial_culture = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.ConformanceLevel = ConformanceLevel.Document;
                settings.CloseOutput      = true;
                settings.Indent           = true;
                settings.Encoding         = Encoding.UTF8;
                // The writer reports UTF-8, and XmlWriter.Create takes that encoding for the
                // declaration it writes.
                EncodedStringWriter writer = new EncodedStringWriter();
                XmlWriter w = XmlWriter.Create(writer, settings);
                // Passing true writes standalone="yes" in the XML declaration.
                w.WriteStartDocument(true);

                w.WriteStartElement("Galapagos");
                w.WriteComment("GP_Solver Dump");
                // The creation time is only an XML comment; Deserialize looks elements up by name,
                // so comments are never read back.
                w.WriteComment(String.Format("Created on: {0}, {1}",
                    DateTime.Now.ToLongTimeString(),
                    DateTime.Now.ToLongDateString()));
                w.WriteElementString("size_initial", m_size_initial.ToString());
                w.WriteElementString("size_minimum", m_size_minimum.ToString());
                w.WriteElementString("initial_boost", m_initial_boost.ToString());
                w.WriteElementString("generation_limit", m_generation_limit.ToString());
                w.WriteElementString("fruitless_limit", m_fruitless_limit.ToString());
                w.WriteElementString("inbreeding", m_inbreeding.ToString());
                w.WriteElementString("maintain", m_maintain.ToString());
                w.WriteElementString("target", String.Format("{0:R}", m_target));
                w.WriteElementString("threshold", String.Format("{0:R}", m_threshold));
                // The solver type is written as its integer value, the runtime limit as a tick
                // count, and the flag as True or False, matching the parsers Deserialize uses.
                w.WriteElementString("solver", ((int)m_solver).ToString());
                w.WriteElementString("runtime_limit", m_runtime_limit.Ticks.ToString());
                w.WriteElementString("use_runtime_limit", m_use_runtime_limit.ToString());
                w.WriteElementString("sa_energy", m_sa_energy.ToString());
                w.WriteElementString("sa_decay", String.Format("{0:R}", m_sa_decay));
                w.WriteElementString("sa_drift", m_sa_drift.ToString());
                
                // Each list is written as a count element followed by numbered elements
                // coupling_0, coupling_1 and so on. Each entry serialises itself inside its
                // element, and Deserialize looks the entries up by the same names.
                w.WriteElementString("coupling_count",Coupling.Count.ToString() );
                for (int i = 0; i < Coupling.Count; ++i)
                {
                    w.WriteStartElement(String.Format("coupling_{0}",i));
                    Coupling[i].Serialize(w);
                    w.WriteEndElement();
                }
                w.WriteElementString("coalescence_count", Coalescence.Count.ToString());
                for (int i = 0; i < Coalescence.Count; ++i)
                {
                    w.WriteStartElement(String.Format("coalescence_{0}",i));
                    Coalescence[i].Serialize(w);
                    w.WriteEndElement();
                }
                w.WriteElementString("mutation_count", Mutations.Count.ToString());
                for (int i = 0; i < Mutations.Count; ++i)
                {
                    w.WriteStartElement(String.Format("mutation_{0}",i));
                    Mutations[i].Serialize(w);
                    w.WriteEndElement();
                }
                w.WriteEndElement();

                w.WriteEndDocument();
                w.Flush();
                w.Close();
                Thread.CurrentThread.CurrentCulture = initial_culture;
                return writer.ToString(); 
            }
            catch (Exception e)
            {
                // Any exception is shown in a message box, and the method returns null instead of
                // throwing.
                MessageBox.Show( e.Message, "Exception in GP_SolverSettings.Serialize()", MessageBoxButtons.OK);
                return null;
            }
        }
        //----------------------------------------------------------------------------
        public bool Deserialize(string data)
        {
            // Null or empty input returns false and leaves every field as it was.
            if (string.IsNullOrEmpty( data ) )
            {
                return false;
            }
            // restore damaged data to acceptable state
            GP_SolverSettings d = Default;
            // Every field is reset to the defaults before any parsing. Elements that are missing
            // or unparsable then keep the default rather than the previous value, and XML that
            // fails to load still leaves the object at the defaults.
            m_size_initial      = d.m_size_initial;
            m_size_minimum      = d.m_size_minimum;
            m_initial_boost     = d.m_initial_boost;
            m_generation_limit  = d.m_generation_limit;
            m_fruitless_limit   = d.m_fruitless_limit;
            m_inbreeding        = d.m_inbreeding;
            m_maintain          = d.m_maintain;
            m_target            = d.m_target;
            m_threshold         = d.m_threshold;
            m_solver            = d.m_solver;
            m_runtime_limit     = d.m_runtime_limit;
            m_use_runtime_limit = d.m_use_runtime_limit;
            m_sa_energy         = d.m_sa_energy;
            m_sa_decay          = d.m_sa_decay;
            m_sa_drift          = d.m_sa_drift;
            // The lists come from a freshly built default and belong to this object alone. They
            // are cleared and refilled below only when a Galapagos element is found.
            m_coupling          = d.m_coupling;
            m_coalescence       = d.m_coalescence;
            m_mutations         = d.m_mutations;
            m_mutations         = d.m_mutations;
            m_coupling          = d.m_coupling;
            m_coalescence       = d.m_coalescence;

            try
            {
                XmlDocument doc   = new XmlDocument();
                doc.LoadXml(data);

                // Only top-level nodes are scanned, and only the first one named Galapagos is read
                // before the break. Input without such a node still returns true with every
                // setting at its default.
                foreach (XmlNode node in doc.ChildNodes)
                {
                    if ("Galapagos" != node.Name)
                    {
                        continue;
                    }
                    // Values read here go straight into the fields, bypassing the setters'
                    // clamping, so a stored size_initial of 1 stays 1. A missing or non-integer
                    // element leaves the default in place.
                    ParseXmlInteger(node, "size_initial", ref m_size_initial);
                    ParseXmlInteger(node, "size_minimum", ref m_size_minimum);
                    ParseXmlInteger(node, "initial_boost", ref m_initial_boost);
                    ParseXmlInteger(node, "generation_limit", ref m_generation_limit);
                    ParseXmlInteger(node, "fruitless_limit", ref m_fruitless_limit);
                    ParseXmlInteger(node, "inbreeding", ref m_inbreeding);
                    ParseXmlInteger(node, "maintain", ref m_maintain);
                    // Read in the invariant culture, as Serialize writes them.
                    ParseXmlDouble(node, "target", ref m_target);
                    ParseXmlDouble(node, "threshold", ref m_threshold);
                    // The solver type is parsed into a temporary int seeded with the current value
                    // and then cast back. An integer with no matching GP_SolverType member is
                    // still stored.
                    int solver = (int)m_solver;
                    ParseXmlInteger(node, "solver", ref solver);
                    m_solver = (GP_SolverType)solver;
                    XmlNode runtime = node.SelectSingleNode("runtime_limit");
                    long ticks;
                    // A missing or non-numeric tick count keeps the default runtime limit.
                    if (runtime != null && long.TryParse(runtime.InnerText, out ticks))
                    {
                        m_runtime_limit = new TimeSpan(ticks);
                    }
                    ParseXmlBoolean(node, "use_runtime_limit", ref m_use_runtime_limit);
                    ParseXmlInteger(node, "sa_energy", ref m_sa_energy);
                    ParseXmlDouble(node, "sa_decay", ref m_sa_decay);
                    ParseXmlInteger(node, "sa_drift", ref m_sa_drift);
                    // After clearing, a missing or unparsable coupling_count leaves the list
                    // empty, and GP_Solver.Evolve throws on an empty coupling list.
                    m_coupling.Clear();
                    int coupling_count = 0;
                    
                    ParseXmlInteger(node, "coupling_count", ref coupling_count );
                    for (int i = 0; i < coupling_count; ++i)
                    {
                        // A missing numbered element is skipped, so the list can end up shorter
                        // than the stored count.
                        XmlNode coupling_node = node.SelectSingleNode(String.Format("coupling_{0}", i));
                        if (null == coupling_node)
                        {
                            continue;
                        }
                        GP_Coupling coupling = new GP_Coupling();
                        coupling.Deserialize(coupling_node);
                        m_coupling.Add(coupling);
                    }
                    m_coalescence.Clear();
                    int coalescence_count = 0;
                    
                    ParseXmlInteger(node, "coalescence_count", ref coalescence_count);
                    for (int i = 0; i < coalescence_count; ++i)
                    {
                        XmlNode coalescence_node = node.SelectSingleNode(String.Format("coalescence_{0}", i));
                        if (null == coalescence_node)
                        {
                            continue;
                        }
                        GP_Coalescence coalescence = new GP_Coalescence();
                        coalescence.Deserialize(coalescence_node);
                        m_coalescence.Add(coalescence);
                    }

                    m_mutations.Clear();
                    int mutation_count = 0;
                    ParseXmlInteger(node, "mutation_count", ref mutation_count);
                    for (int i = 0; i < mutation_count; ++i)
                    {
                        XmlNode mutation_node = node.SelectSingleNode(String.Format("mutation_{0}", i));
                        if (null == mutation_node)
                        {
                            continue;
                        }
                        GP_Mutation mutation = new GP_Mutation();
                        mutation.Deserialize(mutation_node);
                        m_mutations.Add(mutation);
                    }
                    break;
                }
                return true;
            }
            catch (Exception e)
            {
                // Malformed XML or an exception thrown while reading an entry is reported in a
                // message box and returns false. Fields already parsed by then keep their new
                // values.
                MessageBox.Show(e.Message, "Exception in GP_SolverSettings.Deserialize()", MessageBoxButtons.OK);
                return false;
            }
        }
        //----------------------------------------------------------------------------------
        internal static bool ParseXmlInteger(XmlNode node, string name, ref int value )
        {
            // Returns true only when the named child element exists and its text parses as an
            // integer. On false the ref argument is left untouched.
            XmlNode n = node.SelectSingleNode(name);
            if (n == null)
            {
                return false;
            }
            int parsed = 0;
            if( ! int.TryParse( n.InnerText, out parsed ) )
            {
                return false;
            }
            value = parsed;
            return true;
        }
        //----------------------------------------------------------------------------------
        internal static bool ParseXmlDouble(XmlNode node, string name, ref double value)
        {
            XmlNode n = node.SelectSingleNode(name);
            if (n == null)
            {
                return false;
            }
            double parsed = 0;
            // Uses Float plus AllowThousands in the invariant culture, so "1.5e3", "1,500",
            // "Infinity" and "NaN" all parse; on failure the ref argument is left untouched.
            if (!double.TryParse(n.InnerText, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out parsed))
            {
                return false;
            }
            value = parsed;
            return true;
        }
        //----------------------------------------------------------------------------------
        internal static bool ParseXmlBoolean(XmlNode node, string name, ref bool value)
        {
            XmlNode n = node.SelectSingleNode(name);
            if (n == null)
            {
                return false;
            }
            bool parsed = false;
            // bool.TryParse accepts "True" and "False" in any letter case, which covers what
            // bool.ToString writes in Serialize.
            if (!bool.TryParse(n.InnerText, out parsed))
            {
                return false;
            }
            value = parsed;
            return true;
        }
        //----------------------------------------------------------------------------------

        internal class EncodedStringWriter : StringWriter
        {
            public EncodedStringWriter()
            {
            }
            /// <summary>
            /// Overriding Encoding is what makes the XML declaration produced through this writer
            /// read utf-8, where a plain StringWriter would report UTF-16.
            /// </summary>
            public override Encoding Encoding
            {
                get { return Encoding.UTF8; }
            }
        }

    }
    //---------------------------------------------------------------------------------------------
}
