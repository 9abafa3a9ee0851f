/*
 * Holds a mutable pair of integer grid indices that can be set or shifted in place. Pairs are
 * ordered by i first and by j only when i ties, so a sorted list runs row by row.
 */
using System;
namespace GH_Util
{
    public struct GH_2DIndex : IComparable<GH_2DIndex>
    {
        public Int32 i;
        public Int32 j;

        public GH_2DIndex(Int32 new_i, Int32 new_j)
        {
            i = new_i;
            j = new_j;
        }

        public GH_2DIndex(GH_2DIndex other)
        {
            i = other.i;
            j = other.j;
        }

        public void Set(Int32 new_i, Int32 new_j)
        {
            i = new_i;
            j = new_j;
        }

        public void Shift(Int32 offset_i, Int32 offset_j)
        {
            i += offset_i;
            j += offset_j;
        }

        #region IComparable<GH_2DIndex> Members

        /// <summary>
        /// Reachable only through IComparable&lt;GH_2DIndex&gt;. Example: (1, 9) sorts before (2,
        /// 0) because i decides, and (2, 3) sorts before (2, 5) because j breaks the tie.
        /// </summary>
        Int32 IComparable<GH_2DIndex>.CompareTo(GH_2DIndex other)
        {
            if (i < other.i)
                return -1;
            if (i > other.i)
                return 1;

            if (j < other.j)
                return -1;
            if (j > other.j)
                return 1;

            return 0;
        }

        #endregion
    }
}
