/*
 * Runs one generation of an evolutionary search over a species' populations. Evolve takes the
 * species' most recent population as founders and pairs them through each coupling strategy in
 * Settings. It combines each pair with the coalescence strategies in turn, mutates the children
 * and nudges duplicates until the species' genome table no longer contains them. Optional noise
 * and a low-diversity perturbation follow, then fitness is computed, the fittest founders are
 * harvested and the children are appended as the newest population. Species, Settings and
 * FitnessDelegate must be set first, and the returned instruction tells the caller whether to
 * terminate, complete or continue.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Galapagos.Solvers
{
	/// <summary>
	/// Summary description for GP_EvolutionarySolver.
	/// </summary>
	public class GP_EvolutionarySolver
	{
		private GP_Species				m_species;
		private GP_AbortDelegate		m_abort_delegate;
		private GP_FitnessDelegate	m_fitness_delegate;
		/// <summary>
		/// Starts as GP_SolverSettings.Default, but the Settings property accepts null, and Evolve
		/// then throws.
		/// </summary>
		private GP_SolverSettings       m_settings = GP_SolverSettings.Default;
	
		/// <summary>
		/// New instance of GP_EvolutionarySolver.
		/// </summary>
		public GP_EvolutionarySolver() : base()
		{
		}

		/// <summary>
		/// Copy constructor.
		/// </summary>
		public GP_EvolutionarySolver(GP_EvolutionarySolver other)
			: base()
		{
			if(other==null)
				throw new ArgumentNullException("other");
    	
			// Delegates and species are shared with the source, while settings get a new instance
			// built from the source's.
			m_abort_delegate		= other.m_abort_delegate;
			m_fitness_delegate	= other.m_fitness_delegate;
			m_species			= other.m_species;

			if(other.m_settings==null)
			{
				// A source with null settings falls back to the defaults instead of passing the
				// null on.
				m_settings = GP_SolverSettings.Default;
			}
			else
			{
				m_settings = new GP_SolverSettings(other.m_settings);
			}
		}

		public GP_Species Species
		{
			get { return m_species; }
			set { m_species = value; }
		}

		#region Delegates

		public GP_SolverSettings Settings
		{
			get { return m_settings; }
			set { m_settings = value; }
		}

		public GP_AbortDelegate AbortDelegate
		{
			get { return m_abort_delegate; }
			set { m_abort_delegate = value; }
		}

		public GP_FitnessDelegate FitnessDelegate
		{
			get { return m_fitness_delegate; }
			set { m_fitness_delegate = value; }
		}

		#endregion

		#region Evolution

		/// <summary>
		/// Invokes a single generation evolution.
		/// </summary>
		public GP_SolverInstruction Evolve()
		{
			// A noise of zero skips the noise step entirely.
			return Evolve(0);
		}

		/// <summary>
		/// Invokes a single generation evolution. Noise is added if greater than zero.
		/// </summary>
		/// <param name="noise">Noise factor.</param>
		public GP_SolverInstruction Evolve(double noise)
		{
		  int i;

		  if(Species==null)
			    throw new GP_Exception("GP_Solver.Species is a null reference");

		  if(Settings==null)
			    throw new GP_Exception("GP_Solver.Settings is a null reference");

		  // VALIDATION
		  if(FitnessDelegate==null)
			    throw new GP_Exception("GP_Solver.Evolve() cannot be called without a defined Fitness Delegate.");

			// CreateCouples divides by Coupling.Count and CreateOffspring takes a modulus by
			// Coalescence.Count, so an empty list would fail there with a division by zero.
			if(Settings.Coupling.Count == 0)
				throw new GP_Exception("GP_Solver.Evolve() cannot be called without any defined coupling types.");

			if(Settings.Coalescence.Count == 0)
			    throw new GP_Exception("GP_Solver.Evolve() cannot be called without any defined coalescence types.");

		  // The child population is appended at the end of Evolve, so the next call uses it as its
		  // founders.
		  GP_Population founder_population = Species.Populations.MostRecent;

		  // VALIDATION
		  if(founder_population==null)
				throw new GP_Exception("GP_Species.Evolve() cannot be called without a founder population.");

		  // VALIDATION
		  if(founder_population.Count==0)
				throw new GP_Exception("GP_Species.Evolve() cannot be called with an empty founder population.");


        // MATING & OFFSPRING 
        GP_Population child_population = CreateNextGeneration(founder_population, Settings.SizeInitial);
				

				// NOISE
				if(noise > 0)
			    {
				    // Noise is capped at 1, and each gene moves by a random amount between
				    // -0.5·noise and 0.5·noise; for example, noise 0.4 gives a shift between -0.2
				    // and 0.2.
				    noise = Math.Min(noise, 1);

				    GP_Genome child_genome;

				    // Mutate all the children.
				    for(i=0; i<child_population.Count; i++)
				    {
					    child_genome =  child_population[i];
					    // Clears fitness values so they don't describe the genes as they were
					    // before the shift.
					    child_genome.Fitness = double.NaN;
						child_genome.FitnessInternal = double.NaN;

					    for(int k=0; k<child_genome.Count; k++)
					    {
							child_genome[k].NormalisedValue += GP_Galapagos.RandomValue(-0.5 * noise, 0.5 * noise);
					    }
				    }
			    }
        // ~NOISE 


				// BIO-DIVERSITY
				double div = child_population.BioDiversity;
				// Below a diversity of 0.020, children at indices 1, 3, 5 and so on get one random
				// gene raised by between 0 and 0.05.
				if(div < 0.020)
			    {
				    int		gene_index;
				    double	randomness;

				    // Mutate every other child.
				    for(int j=1; j<child_population.Count; j+=2)
				    {
						gene_index		= GP_Galapagos.RandomValue(0, child_population[j].Count);
						randomness		= GP_Galapagos.RandomValue(0, 0.05);

						child_population[j][gene_index].NormalisedValue += randomness;
						child_population[j].AddHistoryRecord("Genome mutated in response to low bio-diversity");
				    }
			    }
				// ~BIO-DIVERSITY

		  //FITTNESS  
		  child_population.ComputeFitness(FitnessDelegate, AbortDelegate, Settings);
        // ~FITTNESS


		  // HARVEST
		  child_population.HarvestFittest(founder_population, Settings.MaintainPercentage);


			// ADD CHILDREN
			Species.Populations.Add(child_population);

		  // EVOLUTIONARY TEST: GENERATIONAL
		  if(Species.Populations.Count >= Settings.GenerationLimit)
    		return GP_SolverInstruction.terminate;


		  // EVOLUTIONARY TEST: FRUITLESS
		  if(Species.Populations.Count >= Settings.FruitlessLimit)
		  {
			  // Compares the newest population's maximum fitness with the one FruitlessLimit
			  // positions earlier. With a limit of 10 and 12 populations, index 11 is compared
			  // with index 1, and equal maxima stop the run. With exactly 10 populations, before
			  // is -1 and nothing is compared.
			  int last		= Species.Populations.Count - 1;
			  int before	= last - Settings.FruitlessLimit;
						
			  if(before >= 0)
			  {
				  double e1 = Species.Populations[before].MaximumFitness;
				  double e2 = Species.Populations[last].MaximumFitness;

				  if(e2 == e1)
					  return GP_SolverInstruction.terminate;
			  }	
		    }


		  // EVOLUTIONARY TEST: FITNESS
		  GP_Genome best_genome = child_population.FittestGenome;

		  // Checked after both terminate tests, so a run at its generation limit returns terminate
		  // even if this fitness would be acceptable.
		  if(best_genome != null && Settings.AcceptableFitness(best_genome.Fitness))
    		return GP_SolverInstruction.complete;


		  // The @ is needed because continue is a C# keyword.
		  return GP_SolverInstruction.@continue;
		}
		#endregion


		#region Mating & Offspring
		/// <summary>
		/// Mates the founder instances and creates offspring population.
		/// </summary>
		/// <param name="founder_population">Founder instances.</param>
		/// <returns>Offspring population.</returns>
		private GP_Population CreateNextGeneration(GP_Population founder_population)
		{
			// Offspring size defaults to the founder count.
			return CreateNextGeneration(founder_population, founder_population.Count);
		}

		/// <summary>
		/// Mates the founder instances and creates offspring population.
		/// </summary>
		/// <param name="founder_population">Founder instances.</param>
		/// <param name="size">size of offspring</param>
		/// <returns>Offspring population.</returns>
		private GP_Population CreateNextGeneration(GP_Population founder_population, int size)
		{
		  // MATE
		  List<GP_Couple>		couples		= CreateCouples(founder_population, size);
		  // The child list can be shorter than size, because couples with a parent not in the
		  // founders, or with a null coalescence result, yield no child.
		  List<GP_Genome>	    child_list	= CreateOffspring(couples, founder_population);
		  GP_Population			child_pop	= new GP_Population(founder_population.Species);

		  child_pop.AddRange(child_list);


		  // MUTATE
		  child_pop.Mutate(Settings.Mutations);

			// MAINTAIN BIO-DIVERSITY
			for(int j=0; j<child_pop.Count; j++)
			{
				GP_Genome	child			= child_pop[j];

				// A failure is only recorded in the history, and the duplicate stays in the
				// population.
				if(CreateUniqueGenome(child)==false)
				{
					child.AddHistoryRecord("Genome could not be made unique.");		
				}
			}

		return child_pop;
		}


		/// <summary>
		/// Creates a genome with unique genes.
		/// </summary>
		/// <param name="genome">Genome to modify.</param>
		/// <returns>True indicates that the genome was made unique in a reasonable time or iterations.</returns>
		private bool CreateUniqueGenome(GP_Genome genome)
		{
			// MAINTAIN BIO-DIVERSITY; 1000 tries to make unique
			for(int i=0; i<1000; i++)
			{
				// Up to 1000 attempts; success is reported as soon as the genome is absent from
				// the species' genome table.
				if(m_species.GenomeTable.Contains(genome, true)==false)
					return true;

				genome.AddHistoryRecord("Genome was mutated to avoid collision");		

				// ADD/SUB 1 to 1% of the genome chromosome range.
				int	rnd_gene_index = GP_Galapagos.RandomValue(0, genome.Count);

				// The step is 1% of the gene's limit span, at least 1, then drawn from 1 to that.
				// For limits 0 to 500 this gives RandomValue(1, 5). For limits 0 to 50 the 1%
				// truncates to 0 and is raised to 1.
				int		range	= genome[rnd_gene_index].UpperLimit - genome[rnd_gene_index].LowerLimit;
				
				range = (int)(range * 0.01);
				range = Math.Max(range, 1);
				range = GP_Galapagos.RandomValue(1, range);

				// A coin flip picks whether the step is added or subtracted.
				if(GP_Galapagos.RandomValue()<0.5)
				{
					genome[rnd_gene_index].Set(genome[rnd_gene_index].Value + range );	

				}
				else
				{
					genome[rnd_gene_index].Set(genome[rnd_gene_index].Value - range );	
				}	
			}
			// After 1000 collisions the genome keeps its last mutated values.
			return false;
		} 



		/// <summary>
		/// Create couples randomly from the founder population.
		/// </summary>
		private List<GP_Couple> CreateCouples(GP_Population founder_population, int size)
		{
			List<GP_Couple>	couples =new List<GP_Couple>();

			// Size is split evenly across coupling strategies. Each share is capped by what
			// remains, measured from couples actually produced, so the last strategy takes the
			// remainder and any shortfall. For size 10 with 3 strategies and full results, the
			// shares are 3, 3 and 4.
			int range	= size / Settings.Coupling.Count;

			for(int i=0; i< Settings.Coupling.Count; i++)
			{
				int s=0;
				if(i==Settings.Coupling.Count-1)
				{
					s = size - couples.Count;
				}
				else
				{
					s = Math.Min(range, size - couples.Count);
				}

				// A null result from a strategy contributes no couples.
				List<GP_Couple>	temp_couples	= Settings.Coupling[i].CreateCouples(founder_population, Settings.InbreedingFactor, s);
				if(temp_couples != null)
					couples.AddRange(temp_couples);
			}

			return couples;
		}


		private List<GP_Genome> CreateOffspring(IList<GP_Couple> couples, GP_Population population)
		{
			// CREATE OFFSPRING
			var offspring		= new List<GP_Genome>(couples.Count);

			// Round robin loop
			int	recombIdx = -1;

			for(int i=0; i<couples.Count; i++)
			{
				// RECOMBINATION
				recombIdx++;
				// Cycles the coalescence strategies round robin, so with two strategies couples 0,
				// 1 and 2 use strategies 0, 1 and 0. The index advances even for skipped couples.
				recombIdx = recombIdx % Settings.Coalescence.Count;
				
				int m_index = population.IndexOf(couples[i].Mother);
				int f_index = population.IndexOf(couples[i].Father);
				
				GP_Genome mother;
				GP_Genome father;
				
				if(m_index >= 0 && f_index >= 0)
				{
					mother		= population[m_index];
					father		= population[f_index];

					// MATING
					var	child	= Settings.Coalescence[recombIdx].Coalesce(mother, father);

					if(child!=null)
					{
						// Parents' offspring counters rise only when a child is actually produced.
						mother.Offspring++;
						father.Offspring++;

						offspring.Add(child);
					}
				}
			}

			return offspring;
		}
		#endregion
	}
}
