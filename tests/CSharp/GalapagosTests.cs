using System;
using Galapagos;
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
      solver.FitnessDelegate = g => g.Fitness = -Math.Abs(g[0].Value - 700) - Math.Abs(g[1].Value - 700);
      solver.Species.CreateFounderPopulation(new GP_Genome(new GP_Gene(0, 0, 1000), new GP_Gene(0, 0, 1000)), 30);
      solver.Species.Populations.MostRecent.ComputeFitness(solver.FitnessDelegate, null, solver.Settings);
      double first = solver.Species.FittestGenome.Fitness;
      for (int i = 0; i < 40; i++)
        if (solver.Evolve() != GP_SolverInstruction.@continue) break;
      var best = solver.Species.FittestGenome;
      Assert.True(best.Fitness >= first);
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
  }
}
