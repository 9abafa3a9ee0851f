using System;
using System.Text;

namespace Galapagos.Solvers {

	/// <summary>
	/// Fitness statistics for population of genomes.
	/// </summary>
	public class GP_FitnessStatistics : IGP_FitnessStatistics {

		/// <summary>
		/// Gets or sets population under analysis.
		/// </summary>
		public GP_Population Population {
			// This holds a reference to the analysed population, not a copy, so later changes to
			// that population show through it.
			get { return m_pop; }
			set { m_pop = value; }
		}
		private GP_Population m_pop;

		/// <summary>
		/// Gets or sets number of genomes included in the statistics.
		/// </summary>
		public int GenomesIncluded {
			get { return m_inc; }
			set { m_inc = value; }
		}
		private int m_inc = 0;

		/// <summary>
		/// Gets or sets number of genomes ignored
		/// </summary>
		public int GenomesIgnored {
			get { return m_ign; }
			set { m_ign = value; }
		}
		private int m_ign = 0;

		/// <summary>
		/// Gets or sets summary of fitness for all of the genomes.
		/// </summary>
		public double TotalFitness {
			get { return m_tot_fitness; }
			set { m_tot_fitness = value; }
		}
		private double m_tot_fitness = 0.0;

		/// <summary>
		/// Gets or sets minimum fitness for all of the genomes.
		/// </summary>
		public double MinimumFitness {
			get { return m_min_fitness; }
			set { m_min_fitness = value; }
		}
		/// <summary>
		/// The sentinel starts are replaced by the first included genome. If no genome is included,
		/// they remain and print as extreme values.
		/// </summary>
		private double m_min_fitness = double.MaxValue;

		/// <summary>
		/// Gets or sets maximum fitness for all of the genomes.
		/// </summary>
		public double MaximumFitness {
			get { return m_max_fitness; }
			set { m_max_fitness = value; }
		}
		private double m_max_fitness = double.MinValue;

		/// <summary>
		/// Gets or sets average fitness for all of the genomes.
		/// </summary>
		public double AverageFitness {
			get { return m_avg_fitness; }
			set { m_avg_fitness = value; }
		}
		/// <summary>
		/// A population with no defined fitness gets NaN here.
		/// </summary>
		private double m_avg_fitness = 0.0;

		/// <summary>
		/// Gets or sets computed fitness standard deviation.
		/// </summary>
		public double FitnessDeviation {
			get { return m_deviation; }
			set { m_deviation = value; }
		}
		/// <summary>
		/// This stays 0 unless at least two genomes are included.
		/// </summary>
		private double m_deviation = 0.0;

		/// <summary>
		/// Return textual representation of statistics.
		/// </summary>
		/// <returns>String of characters.</returns>
		public string FormatStatistics() {
			StringBuilder buf = new StringBuilder();
			buf.AppendLine("+--------------------------------+");
			// Ignored genomes are not reported. Values are shown to two decimals, so very small
			// differences can look equal.
			buf.AppendLine(String.Format("Genomes included: {0}", GenomesIncluded));
			buf.AppendLine(String.Format("   Maximum fitness: {0:0.00}", MaximumFitness));
			buf.AppendLine(String.Format("   Average fitness: {0:0.00}", AverageFitness));
			buf.AppendLine(String.Format("   Minimum fitness: {0:0.00}", MinimumFitness));
			buf.AppendLine(String.Format("   Fitness deviation: {0:0.00}", FitnessDeviation));
			return buf.ToString();
		}
	}
}
