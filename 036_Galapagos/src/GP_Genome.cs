using System;
using SD = System.Drawing;
using System.Diagnostics;
using System.ComponentModel;
using System.Collections.Generic;

namespace Galapagos.Solvers {
	/// <summary>
	/// Genome class, modeling organism.
	/// </summary>
	[DebuggerDisplay("{DebuggerDisplay}")]
	public class GP_Genome : List<GP_Gene>, IComparable<GP_Genome> {

		/// <summary>
		/// Gets debugging string.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		internal string DebuggerDisplay {
			get {
				// debug string
				if (FitnessDefined) {
					return String.Format(
						"size = {0}; fitness = {1:0.00}", Count, Fitness);
				}
				else {
					return String.Format(
						"size = {0}; fitness = undefined", Count
						);
				}
			}
		}

		/// <summary>
		/// Gets textual value-based description of the genome.
		/// </summary>
		internal string GenomeDescription {
			get {
				string[] genestr = new string[Count];
				for (int i = 0; i < Count; ++i) {
					// Example: a normalised value of 0.456 is shown as 46%.
					genestr[i] = String.Format("{0:0}%", 100.0 * this[i].NormalisedValue);
				}
				return String.Format("Genes [{0}]", String.Join(" · ", genestr));
			}
		}

		/// <summary>
		/// Gets unique Guid that identifies the genome.
		/// This is not a spatial identifier.
		/// </summary>
		public Guid GenomeId {
			get { return m_id; }
		}
		private Guid m_id = Guid.NewGuid();

		/// <summary>
		/// Gets or sets the Guid of the mother,
		/// if the genome was created by sexual reproduction.
		/// </summary>
		public Guid MotherId {
			get { return m_mother; }
			set { m_mother = value; }
		}
		private Guid m_mother = Guid.Empty;

		/// <summary>
		/// Gets or sets the Guid of the father, if the genome
		/// was created by sexual reproduction.
		/// </summary>
		public Guid FatherId {
			get { return m_father; }
			set { m_father = value; }
		}
		private Guid m_father = Guid.Empty;

		/// <summary>
		/// Gets or sets the count of genomes (mutated or created from crossbreeding)
		/// derived from this genome in the course of a population evolvement.
		/// </summary>
		public int Offspring {
			get { return m_offspring; }
			set { m_offspring = value; }
		}
		private int m_offspring = 0;

		/// <summary>
		/// Gets list of history records, which contains textual information
		/// about creation process, mutations, crossovers, and so.
		/// </summary>
		public IList<string> History {
			get { return m_history; }
		}

		/// <summary>
		/// Gets whether or not both Fitness and FitnessInternal are defined.
		/// </summary>
		public bool FitnessDefined {
			// Both values must be set. ComputeFitness sets Fitness and then the remapped
			// FitnessInternal, and either one being NaN counts as unscored.
			get {
				if (Double.IsNaN(m_fitness)) {
					return false;
				}
				if (Double.IsNaN(m_fitness_internal)) { 
					return false;
				}
				return true;
			}
		}

		/// <summary>
		/// Gets or sets fitness of the organism.
		/// </summary>
		public double Fitness {
			get {
				return m_fitness;
			}
			set {
				m_fitness = value;
			}
		}
		private double m_fitness = double.NaN;

		/// <summary>
		/// Gets or sets internally remapped fitness value.
		/// </summary>
		internal double FitnessInternal {
			get {
				return m_fitness_internal;
			}
			set {
				m_fitness_internal = value;
			}
		}
		private double m_fitness_internal = double.NaN;

		/// <summary>
		/// Determines whether or not the specified genome
		/// has defined fitness.
		/// </summary>
		/// <param name="genome">Genome to check.</param>
		/// <returns>Returns true if defined, false otherwise.</returns>
		public static bool IsDefinedPredicate(GP_Genome genome) {
			return genome.FitnessDefined;
		}

		/// <summary>
		/// Determines whether or not the specified genome
		/// has undefined fitness.
		/// </summary>
		/// <param name="genome">Genome to check.</param>
		/// <returns>Returns true if undefined, false otherwise.</returns>
		public static bool IsUndefinedPredicate(GP_Genome genome) {
			return !genome.FitnessDefined;
		}

		/// <summary>
		/// Constructs new empty genome.
		/// </summary>
		public GP_Genome() {

		}

		/// <summary>
		/// Constructs new genome from the specified genes.
		/// </summary>
		public GP_Genome(params GP_Gene[] genes) {
			this.AddRange(genes);
		}

		/// <summary>
		/// Clone constructs a genome.
		/// </summary>
		/// <param name="other">Clone source.</param>
		public GP_Genome(GP_Genome other) {
			// The copy gets a fresh GenomeId from the field initialiser, so clones never share an
			// identity with their source. Genes and history are copied so later edits stay
			// independent.
			this.Capacity = other.Count;
			foreach (GP_Gene gene in other) {
				Add(new GP_Gene(gene));
			}
			m_mother = other.m_mother;
			m_father = other.m_father;
			m_offspring = other.m_offspring;
			m_fitness = other.m_fitness;
			m_fitness_internal = other.m_fitness_internal;
			// History is created only on first use, so it stays null for genomes with no records,
			// and History then returns null.
			if (other.m_history != null) {
				m_history = new List<string>(other.m_history);
			}
		}

		/// <summary>
		/// Adds a record to history.
		/// </summary>
		/// <param name="record">Record to add.</param>
		public void AddHistoryRecord(string record) {
			if (m_history == null) {
				m_history = new List<string>();
			}
			m_history.Add(record);
		}

		/// <summary>
		/// Calculates distance between this and another genome.
		/// The genomes must have same bauplan.
		/// </summary>
		/// <param name="other">Candidate for comparison.</param>
		public double Distance(GP_Genome other) {
			if (other == null) {
				throw new ArgumentNullException("other");
			}
			if (other.Count != Count) {
				throw new InvalidOperationException(
					"Genomes are not of the same bauplan"
					);
			}
			double sum = 0.0;
			for (int i = 0; i < Count; ++i) {
				// Each gene is scaled into its own limits before comparing. Example: a value of 5
				// in limits 0 to 10 gives 0.5. Equal limits divide by zero and give NaN or
				// infinity.
				double a = (double)(this[i].Value - this[i].LowerLimit) /
					(double)(this[i].UpperLimit - this[i].LowerLimit);
				double b = (double)(other[i].Value - other[i].LowerLimit) /
					(double)(other[i].UpperLimit - other[i].LowerLimit);
				double delta = Math.Abs(a - b);
				sum += delta * delta;
			}
			// A zero sum returns 0 directly. A NaN sum fails both tests and goes on to Sqrt, which
			// returns NaN.
			if (sum <= 0.0) return 0;
			return Math.Sqrt(sum);
		}

		/// <summary>
		/// Compares this to another genome.
		/// </summary>
		public int CompareTo(GP_Genome other) {
			if (other == null) {
				throw new ArgumentNullException("other");
			}
			// Ordering uses the remapped internal fitness, not the user Fitness, so the sort order
			// follows the solver's remapping.
			double fitness_1 = m_fitness_internal;
			double fitness_2 = other.m_fitness_internal;
			if (Double.IsNaN(fitness_1)) {
				if (Double.IsNaN(fitness_2)) {
					return 0;  // undefined == undefined
				}
				else {
					return -1; // undefined < defined
				}
			}
			else {
				if (Double.IsNaN(fitness_2)) {
					return 1;  // defined > undefined
				}
				else {
					// Defined values compare in ascending order, so List.Sort puts the least fit
					// first.
					return fitness_1.CompareTo(fitness_2);  // defined
				}
			}
		}

		// history container
		private List<string> m_history;
	}
}
