/*
 * Tests the Galapagos solvers and their settings: a generic solver evolving founders toward a
 * goal, annealing tracks and their temperature, the evolution solver's founder boost, settings
 * round trips through XML including under a comma-decimal culture, exclusive coupling, and a
 * capped genome list. Each fitness delegate writes straight into the genome's Fitness. Each test
 * starts from GP_SolverSettings.Default and changes only the settings it checks.
 */
using System;
using Galapagos;
using Galapagos.Solvers;
using Galapagos.GUI;
using System.Collections.Generic;
using Xunit;

namespace Tests
{
  public class GalapagosTests
  {
    [Fact]
    public void SolverEvolvesGenesTowardTheFitnessGoal()
    {
      // Fitness: the closer both genes are to 700, the fitter.
      var solver = new GP_Solver { Species = new GP_Species() };
      solver.Settings = GP_SolverSettings.Default;
      solver.Settings.SizeInitial = 30;
      // Fitness is the negated distance of both gene values from 700, so 0 is best and a genome at
      // 0, 0 scores -1400.
      solver.FitnessDelegate = g => g.Fitness = -Math.Abs(g[0].Value - 700) - Math.Abs(g[1].Value - 700);
      solver.Species.CreateFounderPopulation(new GP_Genome(new GP_Gene(0, 0, 1000), new GP_Gene(0, 0, 1000)), 30);
      // The founders need their fitness computed before FittestGenome can give the baseline
      // compared against after evolving.
      solver.Species.Populations.MostRecent.ComputeFitness(solver.FitnessDelegate, null, solver.Settings);
      double first = solver.Species.FittestGenome.Fitness;
      // At most 40 generations run; the loop stops early once Evolve returns anything but
      // continue.
      for (int i = 0; i < 40; i++)
        if (solver.Evolve() != GP_SolverInstruction.@continue) break;
      var best = solver.Species.FittestGenome;
      Assert.True(best.Fitness >= first);
      // Above -100 means the two genes together lie within 100 of 700.
      Assert.True(best.Fitness > -100, "fitness " + best.Fitness);
    }

    [Fact]
    public void EvolveWithoutCoalescenceIsRefused()
    {
      var solver = new GP_Solver { Species = new GP_Species(), Settings = GP_SolverSettings.Default, FitnessDelegate = g => g.Fitness = 0 };
      solver.Settings.Coalescence.Clear();
      Assert.Throws<GP_Exception>(() => solver.Evolve());
    }

    [Fact]
    public void SettingsRoundTripTheirCoalescence()
    {
      var settings = GP_SolverSettings.Default;
      settings.Coalescence.Clear();
      settings.Coalescence.Add(new GP_Coalescence(GP_CoalescenceAlgorithm.interpolate, 30));
      var copy = new GP_SolverSettings();
      Assert.True(copy.Deserialize(settings.Serialize()));
      Assert.Single(copy.Coalescence);
      Assert.Equal(GP_CoalescenceAlgorithm.interpolate, copy.Coalescence[0].Algorithm);
      Assert.Equal(30, copy.Coalescence[0].Frequency);
    }
    [Fact]
    public void AnnealingTracksCoolAndFindTheGoal()
    {
      // Fitness: the closer the genes are to 700 and 300, the fitter; the goal is 0.
      var settings = GP_SolverSettings.Default;
      settings.Target = 0;
      // A decay of 0.98 makes the temperature fall along a track, which the comparison of the
      // first and third recorded temperatures checks.
      settings.SA_EnergyDecay = 0.98;
      // Genes at 700 and 300 score the target 0; the start genome at 0 and 1000 scores -1400.
      GP_FitnessDelegate fitness = g => g.Fitness = -Math.Abs(g[0].Value - 700) - Math.Abs(g[1].Value - 300);
      var solver = new Galapagos.Solvers.Annealing.GP_Solver(settings, fitness, null);
      var temperatures = new List<double>();
      // Each solved genome records the solver's current temperature; the handler also checks that
      // the event names this solver.
      solver.GenomeSolved += (s, e) => { Assert.Same(solver, e.Solver); temperatures.Add(solver.CurrentTemperature); };
      var start = new GP_Genome(new GP_Gene(0, 0, 1000), new GP_Gene(1000, 0, 1000));
      GP_SolverInstruction result = GP_SolverInstruction.terminate;
      // Up to 20 tracks run, stopping once one reports complete; the first starts from the fixed
      // genome, later ones from random genomes made from it.
      for (int track = 0; track < 20 && result != GP_SolverInstruction.complete; track++)
        result = solver.RunTrack(track == 0 ? start : Galapagos.Solvers.Annealing.GP_Solver.RandomGenome(start));
      // Above -40 means the genes' combined distance from 700 and 300 is under 40.
      Assert.True(solver.FittestGenome.Fitness > -40, "fitness " + solver.FittestGenome.Fitness);
      Assert.True(temperatures[2] < temperatures[0]);
    }

    [Fact]
    public void NumericTargetCompletesOnItsValueNotTheThreshold()
    {
      var settings = GP_SolverSettings.Default;
      settings.Target = 5;
      settings.Threshold = 2;
      var solver = new Galapagos.Solvers.Annealing.GP_Solver(settings, g => g.Fitness = g[0].Value, null);
      // A gene value of 5 equals the target 5 and completes; a value of 2 reaches only the
      // threshold 2 and does not.
      Assert.Equal(GP_SolverInstruction.complete, solver.RunTrack(new GP_Genome(new GP_Gene(5, 0, 10))));
      Assert.NotEqual(GP_SolverInstruction.complete, solver.RunTrack(new GP_Genome(new GP_Gene(2, 2, 2))));
    }

    [Fact]
    public void EvolutionFoundersAreBoostedThenTrimmed()
    {
      var settings = GP_SolverSettings.Default;
      settings.GA_InitialSize = 10;
      // Initial size 10 with boost 3 solves 30 founders, which are cut to the 10 kept in the
      // population; the assertions count both.
      settings.GA_InitialBoost = 3;
      int solved = 0;
      var solver = new Galapagos.Solvers.Evolution.GP_Solver(settings, g => g.Fitness = g[0].Value, null);
      solver.GenomeSolved += (s, e) => solved++;
      solver.CreateFounders(new GP_Genome(new GP_Gene(0, 0, 100)), 1.0);
      Assert.Equal(30, solved);
      Assert.Equal(10, solver.Species.Populations.MostRecent.Count);
      // Founding records one statistics entry, and the Evolve call adds a second.
      Assert.Single(solver.Statistics);
      solver.Evolve();
      Assert.Equal(2, solver.Statistics.Count);
    }

    [Fact]
    public void SettingsRoundTripTheSolverAndRunLimits()
    {
      var settings = GP_SolverSettings.Default;
      settings.Solver = GP_SolverType.Annealing;
      settings.RuntimeLimit = TimeSpan.FromMinutes(90);
      settings.UseRuntimeLimit = true;
      settings.SA_EnergyDecay = 0.9;
      var copy = new GP_SolverSettings();
      Assert.True(copy.Deserialize(settings.Serialize()));
      Assert.Equal(GP_SolverType.Annealing, copy.Solver);
      Assert.Equal(TimeSpan.FromMinutes(90), copy.RuntimeLimit);
      Assert.True(copy.UseRuntimeLimit);
      Assert.Equal(0.9, copy.SA_EnergyDecay);
    }

    [Fact]
    public void SettingsReadBackTheirNumbersUnderACommaDecimalCulture()
    {
      var settings = GP_SolverSettings.Default;
      // Negative infinity and 0.9 are the values checked after reading back under de-DE, where a
      // comma is the decimal separator.
      settings.Target = double.NegativeInfinity;
      settings.SA_EnergyDecay = 0.9;
      string xml = settings.Serialize();
      var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
      // The culture is switched only around Deserialize and restored in finally, so later code on
      // this thread keeps its culture.
      System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
      var copy = new GP_SolverSettings();
      try { Assert.True(copy.Deserialize(xml)); }
      finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
      Assert.Equal(double.NegativeInfinity, copy.Target);
      Assert.Equal(0.9, copy.SA_EnergyDecay);
    }

    [Fact]
    public void ExclusiveCouplingPairsTheIncludedShareOfTheFittest()
    {
      // Eight genomes of fitness 0 to 7; an inclusion of 50 percent leaves the four fittest.
      var population = new GP_Population(new GP_Species());
      // Gene values 0, 100, ..., 700 become fitnesses of the same size, so the four fittest have
      // fitness 400 and above.
      for (int i = 0; i < 8; i++) population.Add(new GP_Genome(new GP_Gene(i * 100, 0, 1000)));
      population.ComputeFitness(g => g.Fitness = g[0].Value, null, GP_SolverSettings.Default);
      var parents = new HashSet<Guid>();
      // Parent ids are gathered in a set so a genome used in several couples counts once.
      foreach (var couple in new GP_Coupling(GP_CouplingAlgorithm.exclusive, 2, 50).CreateCouples(population, 0, 60))
      {
        parents.Add(couple.Mother);
        parents.Add(couple.Father);
      }
      Assert.Equal(4, parents.Count);
      Assert.All(parents, id => Assert.True(population[population.IndexOf(id)].Fitness >= 400));
    }

    [Fact]
    public void GenomeListKeepsOnlyTheFittest()
    {
      // MaxCount 2 caps the list, so the genomes of a whole annealing track are reduced to two.
      var list = new GP_GenomeList { MaxCount = 2 };
      var settings = GP_SolverSettings.Default;
      var solver = new Galapagos.Solvers.Annealing.GP_Solver(settings, g => g.Fitness = g[0].Value, null);
      var genomes = new List<GP_Genome>();
      solver.GenomeSolved += (s, e) => genomes.Add(e.Genome);
      solver.RunTrack(new GP_Genome(new GP_Gene(0, 0, 1000)));
      list.AddGenome(genomes);
      Assert.Equal(2, list.Genomes.Count);
      // Sorting the collected genomes puts the fittest last, and that genome must be the list's
      // first entry.
      genomes.Sort();
      Assert.Same(genomes[genomes.Count - 1], list.Genomes[0]);
    }
  }
}
