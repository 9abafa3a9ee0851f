using System;
using System.Collections.Generic;

namespace Galapagos.Solvers {
	/// <summary>
	/// Models a Genetic Programming population of candidate solutions.
	/// The population is a list of competing candidates (genomes).
	/// </summary>
	public class GP_Population : List<GP_Genome> {

		/// <summary>
		/// Constructs new GA population.
		/// </summary>
		/// <param name="species">Species to create population for.</param>
		public GP_Population(GP_Species species) {
			if (species == null) {
				throw new ArgumentNullException("species");
			}
			m_species = species;
		}

		/// <summary>
		/// Clone constructs a population.
		/// </summary>
		/// <param name="other">Clone source.</param>
		public GP_Population(GP_Population other) {
			if (other == null) {
				throw new ArgumentNullException("other");
			}
			m_species = other.m_species;
			foreach (GP_Genome genome in other) {
				// Genomes are deep copied, so changes to the clone do not reach the source. The
				// species reference is shared.
				this.Add(new GP_Genome(genome));
			}
		}

		/// <summary>
		/// Gets the associated parameter space for genomes.
		/// </summary>
		public GP_Species Species {
			get { return m_species; }
		}

		/// <summary>
		/// Gets the summed fitness for all defined genomes.
		/// </summary>
		public double TotalFitness {
			get {
				double sum = 0.0;
				foreach (GP_Genome genome in this) {
					if (genome.FitnessDefined) {
						sum += genome.FitnessInternal;
					}
				}
				return sum;
			}
		}

		/// <summary>
		/// Gets maximum fitness for all defined genomes.
		/// </summary>
		public double MaximumFitness {
			get {
				// With no defined fitness this returns double.MinValue, not NaN.
				double max = double.MinValue;
				foreach (GP_Genome genome in this) {
					if (genome.FitnessDefined) {
						max = Math.Max(max, genome.FitnessInternal);
					}
				}
				return max;
			}
		}

		/// <summary>
		/// Gets genome with the maximum fitness (the fittest genome).
		/// </summary>
		public GP_Genome FittestGenome {
			get {
				double max = double.MinValue;
				GP_Genome genome_fittest = null;
				foreach (GP_Genome genome in this) {
					if (!genome.FitnessDefined) {
						continue;
					}
					// A strict comparison keeps the earliest of equally fit genomes. The result is
					// null when no fitness is defined.
					if (genome.FitnessInternal > max) {
						max = genome.FitnessInternal;
						genome_fittest = genome;
					}
				}
				return genome_fittest;
			}
		}

		/// <summary>
		/// Gets fitness statistics for the population.
		/// </summary>
		public IGP_FitnessStatistics FitnessStatistics {
			get {
				GP_FitnessStatistics stats = new GP_FitnessStatistics();
				stats.Population = this;
				for (int i = 0; i < this.Count; ++i) {
					if (!this[i].FitnessDefined) { // ignore undefined
						++stats.GenomesIgnored;
						continue;
					}
					double fitness = this[i].FitnessInternal;
					// The first included genome seeds total, minimum and maximum. Without it, the
					// initial MaxValue and MinValue sentinels would leak into the results.
					if (stats.GenomesIncluded == 0) {
						stats.TotalFitness = fitness;
						stats.MaximumFitness = fitness;
						stats.MinimumFitness = fitness;
					}
					else {
						stats.TotalFitness += fitness;
						stats.MaximumFitness = Math.Max(
							stats.MaximumFitness, fitness);
						stats.MinimumFitness = Math.Min(
							stats.MinimumFitness, fitness);
					}
					++stats.GenomesIncluded;
				}
				if (stats.GenomesIncluded > 0) {
					stats.AverageFitness = stats.TotalFitness / stats.GenomesIncluded;
				}
				else { // all genomes undefined
					// NaN marks that there is no average, so consumers can tell it apart from a
					// real zero.
					stats.AverageFitness = Double.NaN;
				}
				if (stats.GenomesIncluded > 1) { // n > 1 to avoid DIV-0
					// calculate fitness standard deviation
					double deviation = 0.0; for (int i = 0; i < this.Count; ++i) {
						if (!this[i].FitnessDefined) continue;
						double difference = stats.AverageFitness - this[i].FitnessInternal;
						deviation += difference * difference;
					}
					// This is the population deviation, dividing by n rather than n-1. Example:
					// fitnesses 1 and 3 give an average of 2 and a deviation of sqrt((1+1)/2) = 1.
					// With fewer than two included genomes it stays 0.
					stats.FitnessDeviation = Math.Sqrt(deviation / stats.GenomesIncluded);
				}
				return stats;
			}
		}

		/// <summary>
		/// Calculates the genetic diversity of the population as the average length
		/// of the difference intervals of the parameter range of each gene, considering
		/// only the genomes that can be mapped on the range [0, 1].
		/// Return zero if Count &lt; 2.
		/// The value must be in the range [0, 1] because 0 ⩽ norm(gene) ⩽ 1.
		/// </summary>
		public double BioDiversity {
			get {
				if (Count < 2) return 0;
				double totaldiff = 0;
				int count = 0;
				// Gene count is taken from the first genome, so every genome must have at least as
				// many genes.
				for (int i = 0; i < this[0].Count; ++i) {
					double min, max;
					if (GeneDiversity(i, out min, out max) == false) continue;
					// Example: normalised values 0.2, 0.5 and 0.9 give a span of 0.7 for that
					// gene.
					totaldiff += (max - min);
					++count;
				}
				if (count == 0) return 0;
				return totaldiff / count;
			}
		}

		/// <summary>
		/// Calcultes difference between the minimum and maximum heterozygote,
		/// considering the normalised values (0 ⩽ x ⩽ 1).
		/// Return true if the values are defined,
		/// or false otherwise.
		/// </summary>
		private bool GeneDiversity(int index, out double min, out double max) {
			min = double.MaxValue;
			max = double.MinValue;
			bool defined = false;
			for (int i = 0; i < Count; ++i) {
				double norm = this[i][index].NormalisedValue;
				// Genes whose normalised value is NaN are skipped. A gene with no defined values
				// across the whole population is excluded from the average, not counted as zero.
				if (Double.IsNaN(norm)) continue;
				min = Math.Min(min, norm);
				max = Math.Max(max, norm);
				defined = true;
			}
			return defined;
		}

		/// <summary>
		/// Gets index of genome with the specified logical ID, or -1 if the objec
		/// is not present in the population.
		/// </summary>
		public int IndexOf(Guid id) {
			for (int i = 0; i < Count; ++i) {
				if (this[i].GenomeId.Equals(id)) {
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Computes fitness of the specified inidivudals that
		/// make up the population.
		/// </summary>
		/// <param name="func_fitness">Fitness objective function.</param>
		/// <param name="func_abort">Abort function pointer.</param>
		/// <param name="settings">Solver settings.</param>
		/// <returns>GP_ComputationResult.success or
		/// GP_ComputationResult.abort</returns>
		public GP_ComputationResult ComputeFitness(
			GP_FitnessDelegate func_fitness,
			GP_AbortDelegate func_abort,
			GP_SolverSettings settings) {
			if (func_fitness == null) {
				throw new ArgumentNullException("func_fitness");
			}
			if (settings == null) {
				throw new ArgumentNullException("settings");
			}
			// Foreach over this list means the fitness function must not add or remove genomes.
			foreach (GP_Genome genome in this) {
				if (genome.FitnessDefined) {
					continue; // previously evaluated
				}
				// The fitness function is expected to set genome.Fitness. If it leaves NaN,
				// FitnessDefined stays false and the genome is evaluated again on the next call.
				func_fitness(genome);
				genome.FitnessInternal = settings.RemapFitness(genome.Fitness);
				// Abort is checked only after a genome is scored, so an aborted run keeps every
				// score already written and resumes at the first unscored genome.
				if (func_abort != null) {
					if (func_abort() == true) {
						return GP_ComputationResult.abort;
					}
				}
			}
			return GP_ComputationResult.success;
		}

		/// <summary>
		/// Applies a set of mutation operations to the population.
		/// </summary>
		/// <param name="mutations">Mutations to apply.</param>
		internal void Mutate(IEnumerable<GP_Mutation> mutations) {
			if (mutations == null) {
				throw new ArgumentNullException("mutations");
			}
			foreach (GP_Mutation mutation in mutations) {
				if (mutation == null) continue;
				Mutate(mutation);
			}
		}

		/// <summary>
		/// Applies a mutation operation to the population.
		/// </summary>
		/// <param name="mutation">Mutation to apply.</param>
		internal void Mutate(GP_Mutation mutation) {
			if (mutation == null) {
				throw new ArgumentNullException("mutation");
			}
			// Each genome is passed to the mutation in turn. How a genome changes is up to the
			// mutation.
			foreach (GP_Genome genome in this) {
				mutation.MutateGenome(genome);
			}
		}

		/// <summary>
		/// Harvests a percentage of fittest genomes from a given collection
		/// and places them in this collection if they are fitter than the
		/// existing genomes. One genome is always harvested from the specified
		/// collection (collection has Count ⩾ 1).
		/// </summary>
		/// <param name="collection">
		/// Collection of GP_Genome objects.
		/// </param>
		/// <param name="percentage">
		/// Percentage of fittest genomes to harvest from the specified collection, in the range (0, 100).
		/// </param>
		/// <returns>
		/// Returns number of replaced genomes.
		/// </returns>
		internal int HarvestFittest(
			IEnumerable<GP_Genome> collection,
			int percentage) {
			if (collection == null) {
				return 0;
			}
			if (percentage <= 0) {
				return 0;
			}
			if (percentage > 100) {
				percentage = 100;
			}
			// number of genomes to harvest from the specified collection
			int count = (int)(0.01 * percentage * Count);
			count = Math.Max(count, 1);  // harvest at least one
			List<GP_Genome> parents = new List<GP_Genome>();
			// Snapshot both sides so this list can be rebuilt after replacement; the caller's
			// collection is only read, never changed.
			List<GP_Genome> candidates = new List<GP_Genome>();
			parents.AddRange(this);
			candidates.AddRange(collection);
			// ignore undefined genomes
			candidates.RemoveAll(GP_Genome.IsUndefinedPredicate);
			if (candidates.Count == 0) {
				// all genomes undefined
				return 0;
			}
			// Parents are sorted ascending and candidates descending, so the weakest parent is
			// matched with the strongest candidate. Undefined parents sort first and are replaced
			// before any defined ones.
			parents.Sort();
			candidates.Sort();
			candidates.Reverse();
			int harvested = 0;
			for (int i = 0, k = 0; true; ) {
				// stop areas
				if (i >= parents.Count) break;
				if (k >= count) break;
				if (harvested >= candidates.Count) break;
				// add offspring to a parent if it is fitter
				if (candidates[harvested].FitnessInternal > parents[i].FitnessInternal) {
					// The candidate is copied, so it gets a new GenomeId while keeping its fitness
					// and history. Resetting Offspring starts its count afresh in this generation.
					parents[i] = new GP_Genome(candidates[harvested]);
					parents[i].Offspring = 0;
					parents[i].AddHistoryRecord("Genome carried over from previous generation.");
					++i;
					++k;
					++harvested;
				}
				else {
					break;
				}
			}
			// The list is rebuilt after the loop because parents was reordered by sorting. The
			// final sort leaves the population ascending, with the fittest last.
			Clear();
			AddRange(parents);
			Sort();
			return harvested;
		}

		/// <summary>
		/// Retains the specified number of the fittest genomes.
		/// </summary>
		/// <param name="amount">Number of genomes to retain.</param>
		public void RetainFittest(int amount) {
			// A zero or negative amount empties the population. An amount at or above Count keeps
			// it unchanged.
			if (amount <= 0) {
				Clear();
				return;
			}
			if (amount >= Count) {
				return;
			}
			// Sorting ascending and then reversing puts the fittest first, with undefined genomes
			// last, so undefined genomes are dropped before defined ones.
			List<GP_Genome> list = new List<GP_Genome>(this);
			list.Sort(); list.Reverse();
			Clear(); AddRange(list.GetRange(0, amount));
		}

		// parameter type
		private GP_Species m_species;
	}
}
