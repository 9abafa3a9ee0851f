using System;
using System.Collections;
using System.Collections.Generic;

namespace Galapagos.Solvers
{
    /// <summary>
    /// Compares two genome hash arrays.
    /// </summary>
    internal class GP_GenomeHashComparer : IComparer<int[]>
    {
        /// <summary>
        /// Compares the two hash arrays.
        /// </summary>
        /// <param name="x">First hash array.</param>
        /// <param name="y">Second hash array.</param>
        /// <returns>int value indicating left-to-right relationships, following the IComparer convention.</returns>
        public int Compare(int[] x, int[] y)
        {
            // Longer arrays come after shorter ones that share their prefix, giving the strict
            // order SortedDictionary needs.
            int l1 = x.Length;
            int l2 = y.Length;

            // if both arrays are of the same length, simply do a value-by-value comparison
            if (l1 == l2)
            {
                // Equal lengths are compared element by element, with the first difference
                // deciding.
                for (int i = 0; i < l1; i++)
                {
                    // use little condition
                    if (x[i] < y[i])
                        return -1;
                    else if (x[i] > y[i])
                        return 1;
                }
                // were equal
                return 0;
            }

            // if they are of different length, consider the shorter array "smaller"

            // if the left array is smaller
            if (l1 < l2)
            {
                // Arrays with the same prefix differ only in length, and the shorter one sorts
                // first.
                for (int i = 0; i < l1; i++)
                {
                    // use little condition
                    if (x[i] < y[i])
                        return -1;
                    else if (x[i] > y[i])
                        return 1;
                }
                // y is bigger
                return -1;
            }
            else
            {
                // if the left array is of greater size
                if (l1 > l2)
                {
                    for (int i = 0; i < l2; i++)
                    {
                        // use little condition
                        if (x[i] < y[i])
                            return -1;
                        else if (x[i] > y[i])
                            return 1;
                    }
                    // x is bigger
                    return 1;
                }
            }

            // Not reachable, because the length cases above cover every pair.
            return 0;
        }
    }

    /// <summary>
    /// Genome-guid hash container.
    /// </summary>
    internal class GP_GenomeTable
    {
        #region Private Members
        /// <summary>
        /// Keys are arrays, so a custom comparer is needed; the default comparer would order them
        /// by reference, not by content.
        /// </summary>
        private SortedDictionary<int[], Guid> m_table = new SortedDictionary<int[], Guid>(new GP_GenomeHashComparer());
        #endregion

        #region Public Methods
        /// <summary>
        /// Gets the amount of genome-guid mappings
        /// </summary>
        public int Count
        {
            get
            {
                return m_table.Count;
            }
        }

        /// <summary>
        /// Clears this table
        /// </summary>
        public void Clear()
        {
            m_table.Clear();
        }

        /// <summary>
        /// Checks whether a genome can be found within this table. If neccessary, this method also adds the genome.
        /// </summary>
        /// <param name="genome">The genome to check.</param>
        /// <param name="add">True to add the genome if not found. False to only check for the genome.</param>
        /// <returns>True if the genome can be found within this table.</returns>
        public bool Contains(GP_Genome genome, bool add)
        {
            // assemble a hash array
            int len = genome.Count;
            int[] hash = new int[len];
            for (int i = 0; i < len; i++)
            {
                // The key is built from raw gene values, so genomes with equal values count as
                // duplicates even when their identifiers differ.
                hash[i] = genome[i].Value;
            }

            // check existence
            if (m_table.ContainsKey(hash))
            {
                // If an equal genome is already stored, the stored identifier is kept and this
                // genome is not added.
                return true;
            }

            // add
            if (add)
            {
                m_table.Add(hash, genome.GenomeId);
            }

            return false;
        }
        #endregion

    }
}
