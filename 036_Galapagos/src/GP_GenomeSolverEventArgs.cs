/*
 * Event data that exposes a species, one of its populations and a genome. MappedFitness reads the
 * genome's FitnessInternal rather than its Fitness, and only code in the same assembly can
 * construct instances.
 */
using System;

namespace Galapagos.Solvers
{
	/// <summary>
	/// Summary description for GP_GenomeSolverEventArgs.
	/// </summary>
	public class GP_GenomeSolverEventArgs : EventArgs 
	{
		private GP_Species			m_species;
		private GP_Population		m_population;
		private GP_Genome		m_genome;

		internal GP_GenomeSolverEventArgs(GP_Species species, GP_Population population, GP_Genome genome)
		{
			m_species		= species;
			m_population	= population;
			m_genome			= genome;
		}

		public GP_Species Species 
		{
			get { return m_species; }
		}

		public GP_Population Population 
		{
			get { return m_population; }
		}

		public GP_Genome Genome 
		{
			get { return m_genome; }
		}

		public double MappedFitness 
		{
			get { return m_genome.FitnessInternal; }
		}
	}
}
