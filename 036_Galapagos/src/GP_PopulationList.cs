using System.Collections.Generic;

namespace Galapagos.Solvers
{
    /// <summary>
    /// A list of populations.
    /// </summary>
    public class GP_PopulationList : List<GP_Population>
    {
        /// <summary>
        /// Empty constructor.
        /// </summary>
        public GP_PopulationList()
          : base()
        {
        }
        /// <summary>
        /// Minimal constructor.
        /// </summary>
        /// <param name="initial_capacity">Minimum capacity for this list.</param>
        public GP_PopulationList(int initial_capacity)
          : base(initial_capacity)
        {
        }

        /// <summary>
        /// Gets the most recent population in this collection.
        /// </summary>
        public GP_Population MostRecent
        {
            get
            {
                // An empty list has no most recent population, so callers get null rather than an
                // index exception.
                if (this.Count == 0)
                    return null;
                // Populations are appended in generation order, so the last entry is the newest.
                return this[this.Count - 1];
            }
        }
    }
}
