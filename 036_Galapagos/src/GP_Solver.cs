/*
 * Runs one generation of the genetic search per Evolve call, starting from the newest population
 * of the assigned species. The settings supply sizes, limits and the coupling, coalescence and
 * mutation lists. Founders are paired by each coupling entry in turn. Each couple produces at most
 * one child, with coalescence entries taken round-robin. The mutation list is applied next, and
 * any child already found in the species' genome table is nudged. Evolve can then perturb genes,
 * computes fitness through the caller's delegate, passes the previous generation to HarvestFittest
 * and stores the new population before choosing terminate, complete or continue. Species,
 * FitnessDelegate and a non-empty founder population must exist before the first call.
 */
using System;
using System.Collections.Generic;

namespace Galapagos.Solvers
{
    //--------------------------------------------------------------------
    /// <summary>
    /// GP_AbortDelegate - used to indicate some abort condition
    /// When called by the solver, passes back true if the operation should be aborted
    /// </summary>
    public delegate bool GP_AbortDelegate();

    //--------------------------------------------------------------------
    /// <summary>
    /// GP_FitnessDelegate - user needs to provide a FitnessDelegate
    /// Solver will call this delegate for each genome, to compute genome fitness
    /// User looks at genome and computes a fitness value from the gene values
    /// </summary>
    public delegate void GP_FitnessDelegate(GP_Genome genome);
    //--------------------------------------------------------------------
    //---------------------------------------------------------------------
    public class GP_Solver
    {
        //-----------------------------------------------------------------------------------------
        private GP_Species          m_species;
        /// <summary>
        /// Default builds a new settings object on every read, so each solver starts with its own
        /// instance.
        /// </summary>
        private GP_SolverSettings   m_settings = GP_SolverSettings.Default;
        private GP_AbortDelegate    m_abort_delegate;
        private GP_FitnessDelegate  m_fitness_delegate;

        //-----------------------------------------------------------------------------------------

        public GP_Solver()
        {
        }

        //-----------------------------------------------------------------------------------------

        public GP_Solver( GP_Solver other )
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            // Species and both delegates are shared with the source solver by reference. The
            // settings object and its lists are new instances, so entries can be added or removed
            // on one solver without touching the other. A null source falls back to a fresh
            // default.
            m_abort_delegate    = other.m_abort_delegate;
            m_fitness_delegate  = other.m_fitness_delegate;
            m_species           = other.m_species;
            if (other.m_settings == null)
            {
                m_settings = GP_SolverSettings.Default;
            }
            else
            {
                m_settings = new GP_SolverSettings( other.m_settings );
            }
        }
        //-----------------------------------------------------------------------------------------
        public GP_Species Species
        {
            get { return m_species; }
            set { m_species = value; }
        }
        //-----------------------------------------------------------------------------------------
        public GP_SolverSettings Settings
        {
            get { return m_settings; }
            set { m_settings = value; }
        }
        //-----------------------------------------------------------------------------------------
        public GP_AbortDelegate AbortDelegate
        {
            get { return m_abort_delegate; }
            set { m_abort_delegate = value; }
        }
        //-----------------------------------------------------------------------------------------
        public GP_FitnessDelegate FitnessDelegate
        {
            get { return m_fitness_delegate; }
            set { m_fitness_delegate = value; }
        }
        //-----------------------------------------------------------------------------------------

        public GP_SolverInstruction Evolve()
        {
            // A noise of 0 skips the noise block in Evolve entirely.
            return Evolve( 0.0 );
        }

        //-----------------------------------------------------------------------------------------

        public GP_SolverInstruction Evolve(double noise)
        {
            // All preconditions are checked before anything is created or added to the species, so
            // a throw leaves the population history unchanged.
            if (Species == null)
            {
                throw new GP_Exception("GP_Solver.Species is a null reference");
            }
            if (Settings == null)
            {
                throw new GP_Exception("GP_Solver.Settings is a null reference");
            }
            if (FitnessDelegate == null)
            {
                throw new GP_Exception("GP_Solver.Evolve() cannot be called without a defined Fitness Delegate.");
            }
            if (Settings.Coupling.Count == 0)
            {
                throw new GP_Exception("GP_Solver.Evolve() cannot be called without any defined coupling types.");
            }
            if (Settings.Coalescence.Count == 0)
            {
                throw new GP_Exception("GP_Solver.Evolve() cannot be called without any defined coalescence types.");
            }
            // The most recent population supplies the parents here and is later handed to
            // HarvestFittest.
            GP_Population memory = Species.Populations.MostRecent;
            if (memory == null)
            {
                throw new GP_Exception("GP_Species.Evolve() cannot be called without a founder population.");
            }
            if (memory.Count == 0)
            {
                throw new GP_Exception("GP_Species.Evolve() cannot be called with an empty founder population.");
            }
            // The new generation is requested at SizeInitial whatever the founder count is;
            // CreateCouples divides that number among the coupling entries.
            GP_Population next = CreateNextGeneration(memory, Settings.SizeInitial);
            //---------------------------------------------------------------------
            // noise injection to work around stability problems ...
            // this part is an experiment - i.e. the noise magnitude could probably be zero.
            if (noise > 0)
            {
                // Noise is capped at 1. Each gene then moves by an offset drawn between -0.5·noise
                // and +0.5·noise in normalised units, so noise 0.2 on a 0..1000 gene allows up to
                // about 100 either way. The NormalisedValue setter clamps the result back into
                // range.
                noise = Math.Min(noise, 1);
                for (int i = 0; i < next.Count; ++i)
                {
                    GP_Genome each = next[i];
                    // Fitness is reset to NaN only in this block, because here the genes of every
                    // genome change after the offspring were built.
                    each.Fitness            = double.NaN;
                    each.FitnessInternal    = double.NaN;
                    for (int g = 0; g < each.Count; ++g)
                    {
                        GP_Gene gene = each[g];
                        gene.NormalisedValue += GP_Galapagos.RandomValue(-0.5 * noise, 0.5 * noise);
                    }
                }
            }
            //---------------------------------------------------------------------
            // artificially increase variation if the population becomes too stable,
            // i.e. if the BioDiversity is too low.
            double bio_diversity = next.BioDiversity;
            // Below a BioDiversity of 0.05, the genomes at indices 1, 3, 5 and so on each get one
            // random gene shifted by a normalised offset drawn between 0 and 0.05; even-indexed
            // genomes are left alone. Each change is recorded in the genome's history.
            if (bio_diversity < 0.05)
            {
                for (int i = 1; i < next.Count; i += 2)
                {
                    int seed = GP_Galapagos.RandomValue( 0, next[i].Count );
                    double noise_value = GP_Galapagos.RandomValue( 0, 0.05 );
                    next[i][seed].NormalisedValue += noise_value;
                    next[i].AddHistoryRecord("Genome mutated in response to low bio-diversity");
                }
            }
            // Fitness is computed only after every gene change above. The new generation is added
            // to the history only after the harvest, so later fruitless checks see its final
            // MaximumFitness.
            next.ComputeFitness( FitnessDelegate, AbortDelegate, Settings ); 
            next.HarvestFittest(memory, Settings.MaintainPercentage );
            m_species.Populations.Add( next );
            // The count includes the founder population, so with the default GenerationLimit of
            // 1000 the run ends once the history holds 1000 populations, and a limit of 1 ends it
            // after the first call.
            if (m_species.Populations.Count >= Settings.GenerationLimit)
            {
                return GP_SolverInstruction.terminate;
            }
            // Stagnation test: with FruitlessLimit 20 and 25 stored populations, index 24 is
            // compared with index 4, and an exactly equal maximum fitness ends the run. With
            // exactly 20 stored the lookback index is -1, so the test is skipped.
            if (m_species.Populations.Count >= Settings.FruitlessLimit)
            {
                int most_recent_index  = m_species.Populations.Count-1;
                int check_island_index = most_recent_index - Settings.FruitlessLimit;
                if (check_island_index >= 0)
                {
                    double pm = m_species.Populations[check_island_index ].MaximumFitness;
                    double nm = m_species.Populations[most_recent_index  ].MaximumFitness;
                    if (nm == pm)
                    {
                        return GP_SolverInstruction.terminate;
                    }
                }
            }
            // Completion is checked last, so a generation that hits the generation limit or
            // stagnates returns terminate even if its fittest genome is acceptable.
            GP_Genome all_time_best = next.FittestGenome;
            if (all_time_best != null)
            {
                if (Settings.AcceptableFitness( all_time_best.Fitness ) )
                {
                    return GP_SolverInstruction.complete;
                }
            }
            return GP_SolverInstruction.@continue;
        }
        //-----------------------------------------------------------------------------------------
        private GP_Population CreateNextGeneration(GP_Population founder_population)
        {
            return CreateNextGeneration(founder_population, founder_population.Count);
        }
        //-----------------------------------------------------------------------------------------
        private GP_Population CreateNextGeneration(GP_Population founder_population, int size)
        {
            // Couples, then offspring, then a population under the founders' species, then
            // mutation, then uniqueness. Uniqueness comes last so that the final gene values are
            // the ones checked against the species table.
            List<GP_Couple  > couples   = CreateCouples(founder_population, size);
            List<GP_Genome  > offspring = CreateOffspring(couples,founder_population);
            GP_Population     retval    = new GP_Population( founder_population.Species );
            retval.AddRange( offspring );
            retval.Mutate( Settings.Mutations );
            for (int i = 0; i < retval.Count; ++i)
            {
                // A genome that remains a duplicate is still kept in the generation; it only gets
                // a history note.
                bool unique = CreateUniqueGenome(retval[i]);
                if (!unique)
                {
                    retval[i].AddHistoryRecord("Genome could not be made unique.");
                }
            }
            return retval;
        }
        //-----------------------------------------------------------------------------------------
        private bool CreateUniqueGenome(GP_Genome genome)
        {
            // Up to 1000 attempts. Each attempt checks the species' genome table and, on a hit,
            // shifts one random gene by a step between 1 and 1% of its range, up or down with
            // equal chance. The genome is changed in place even when the method finally returns
            // false.
            for (int attempt = 0; attempt < 1000; ++attempt)
            {
                if (!m_species.GenomeTable.Contains(genome, true))
                {
                    return true;
                }
                genome.AddHistoryRecord("Genome was mutated to avoid collision");
                int gi = GP_Galapagos.RandomValue(0, genome.Count);
                GP_Gene g = genome[gi];
                int delta = g.UpperLimit - g.LowerLimit;
                // For range 0..1000 the step is drawn from RandomValue(1, 10). For ranges under
                // 100 the 1% truncates to 0 and Math.Max lifts it to 1. Set clamps the shifted
                // value, so a gene sitting at a limit may not move in that attempt.
                delta = (int)(delta * 0.01);
                delta = Math.Max(delta, 1);
                delta = GP_Galapagos.RandomValue(1, delta);
                if (GP_Galapagos.RandomValue() < 0.5)
                {
                    genome[gi].Set(genome[gi].Value + delta);
                }
                else
                {
                    genome[gi].Set(genome[gi].Value - delta);
                }
            }
            return false;
        }
        //-----------------------------------------------------------------------------------------
        private List<GP_Couple> CreateCouples(GP_Population founder_population, int size)
        {
            List<GP_Couple> retval = new List<GP_Couple>();
            // Integer division splits the size evenly, and the last entry takes whatever remains.
            // With size 50 and three entries the requests are 16, 16 and 18. Because the remainder
            // is measured from retval.Count, later requests shift if an earlier entry returns more
            // or fewer couples than asked.
            int division = size / Settings.Coupling.Count;
            for (int i = 0; i < Settings.Coupling.Count; ++i)
            {
                int subsize = 0;
                if (i == (Settings.Coupling.Count - 1))
                {
                    subsize = size - retval.Count;
                }
                else
                {
                    subsize = Math.Min(division, size - retval.Count);
                }
                List<GP_Couple> couples = Settings.Coupling[i].CreateCouples(
                    founder_population, 
                    Settings.InbreedingFactor,
                    subsize);
                // A null result from a coupling entry is skipped rather than treated as an error.
                if (couples != null)
                {
                    retval.AddRange(couples);
                }
            }
            return retval;
        }

        //-----------------------------------------------------------------------------------------
        /// <summary>
        /// Create offspring using the coalescence algorithms.
        /// </summary>
        /// <param name="couples">list of couples - each couple is to produce offspring</param>
        /// <param name="population">population - used to look up mother and father genes</param>
        /// <returns>list of offspring</returns>
        private List<GP_Genome> CreateOffspring(IList<GP_Couple> couples, GP_Population population)
        {
            // algorithm starts at -1, so the first couple uses coalescence entry 0; with three
            // entries the couples use 0, 1, 2, 0, 1, 2 and so on. The counter advances even for
            // couples that are skipped.
            List<GP_Genome> retval = new List<GP_Genome>(couples.Count);
            int algorithm = -1;
            for (int i = 0; i < couples.Count; ++i)
            {
                ++algorithm;
                algorithm %= Settings.Coalescence.Count;
                // Parents are looked up in the founder population. A couple with either parent
                // missing produces no child, so the offspring list can be shorter than the couple
                // list.
                int mom_index = population.IndexOf(couples[i].Mother);
                int dad_index = population.IndexOf(couples[i].Father);
                if (mom_index < 0 || dad_index < 0)
                {
                    continue;
                }
                GP_Genome mom = population[mom_index];
                GP_Genome dad = population[dad_index];
                GP_Genome son = Settings.Coalescence[algorithm].Coalesce(mom, dad);
                if (son != null)
                {
                    // Both parents' offspring counters rise only when coalescence actually
                    // returned a child.
                    mom.Offspring += 1;
                    dad.Offspring += 1;
                    retval.Add(son);
                }
            }
            return retval;
        }
        //-----------------------------------------------------------------------------------------
    }
    //---------------------------------------------------------------------
}
