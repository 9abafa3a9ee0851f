/*
 * Holds one integer gene value with an inclusive lower and upper limit, and keeps the value
 * clamped into that range whenever it goes through Set. The three-argument Set orders the limits
 * itself. The single-argument Set, the constructor and Interpolate all route through it, and the
 * NormalisedValue setter does too whenever the range is not empty. NormalisedValue maps the value
 * onto 0..1 across the range, Interpolate blends two genes field by field, and DistanceTo compares
 * raw values only. The Value, LowerLimit and UpperLimit setters write their fields directly, with
 * no clamping or reordering.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;

namespace Galapagos.Solvers
{
    //---------------------------------------------------------------------
    [DebuggerDisplay("{DebuggerDisplay}")]
    public class GP_Gene
    {
        //-----------------------------------------------------------------
        private int m_value;
        /// <summary>
        /// A gene built with the parameterless constructor starts at value 0 in the range 0 to
        /// 1000.
        /// </summary>
        private int m_min = 0;
        private int m_max = 1000;
        //-----------------------------------------------------------------
        public GP_Gene()
        {
        }
        //-----------------------------------------------------------------
        public GP_Gene( int value, int lower_limit, int upper_limit )
        {
            // Goes through Set, so limits given in reverse are ordered and the value is clamped;
            // for example (1500, 1000, 0) yields range 0..1000 with value 1000.
            Set( value, lower_limit, upper_limit);
        }
        //-----------------------------------------------------------------
        public GP_Gene(GP_Gene other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            m_min = other.m_min;
            m_max = other.m_max;
            m_value = other.m_value;
        }
        //-----------------------------------------------------------------
        public static GP_Gene Interpolate(GP_Gene A, GP_Gene B, double factor)
        {
            if (A == null)
            {
                throw new ArgumentNullException("A");
            }
            if (B == null)
            {
                throw new ArgumentNullException("B");
            }
            // Both limits and the value are blended linearly and truncated toward zero by the int
            // cast; with A = [0~100] 20, B = [0~200] 60 and factor 0.5 the result is [0~150] 40.
            // The factor is not limited to 0..1, so other factors extrapolate.
            int min = (int)(A.LowerLimit + factor * (B.LowerLimit - A.LowerLimit));
            int max = (int)(A.UpperLimit + factor * (B.UpperLimit - A.UpperLimit));
            int val = (int)(A.Value      + factor * (B.Value - A.Value));

            GP_Gene retval = new GP_Gene();
            // Set reorders min and max if the blend flipped them and clamps val into the blended
            // range.
            retval.Set(val, min, max);
            return retval;
        }
        //-----------------------------------------------------------------
        public double NormalisedValue
        {
            get 
            { 
                // A zero-width range reports 0; otherwise the result is (value - min) / (max -
                // min), so 250 in 0..1000 gives 0.25.
                int v = m_max - m_min;
                if (v == 0)
                {
                    return 0;
                }
                return (double)(m_value - m_min) / (double)v; 
            }
            set 
            { 
                int v = m_max - m_min;
                if (v == 0)
                {
                    // On a zero-width range any normalised input pins the value to the single
                    // allowed number.
                    m_value = m_min;
                }
                else
                {
                    // The product is truncated toward zero and Set then clamps it, so inputs below
                    // 0 or above 1 land on the limits; 0.2579 on 0..1000 becomes 257.
                    m_value = (int)(m_min + value * v);
                    Set( m_value );
                }
            }
        }
        //-----------------------------------------------------------------
        public int Value
        {
            get { return m_value; }
            set { m_value = value; }
        }
        //-----------------------------------------------------------------
        public int LowerLimit
        {
            get { return m_min; }
            set { m_min = value; }
        }
        //-----------------------------------------------------------------
        public int UpperLimit
        {
            get { return m_max; }
            set { m_max = value; }
        }
        //-----------------------------------------------------------------
        public int DistanceTo(GP_Gene other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            // Limits are ignored, so genes with different ranges but equal values are 0 apart.
            return Math.Abs( other.Value - Value );
        }
        //-----------------------------------------------------------------
        public void Set( int value )
        {
            Set( value, m_min, m_max);
        }
        //-----------------------------------------------------------------
        public void Set( int value, int limit_0, int limit_1 )
        {
            // Ordering the limits before clamping guarantees min <= value <= max on return,
            // whichever order the limits arrive in.
            m_min   = Math.Min( limit_0, limit_1 );
            m_max   = Math.Max( limit_0, limit_1 );
            m_value = value;
            m_value = Math.Max( m_value, m_min );
            m_value = Math.Min( m_value, m_max );
        }
        //-----------------------------------------------------------------
        internal string DebuggerDisplay
        {
            get
            {
                // Shows as, for example, "[0~1000] 250".
                return String.Format("[{0}~{1}] {2}", m_min, m_max, m_value);
            }
        }
        //-----------------------------------------------------------------
    }
    //---------------------------------------------------------------------
}
