/*
 * Samples the managed heap size at each traced frame, and reduces a query's samples to their
 * lowest and highest values. MemoryUseMeasure.Compute asks the garbage collector for the current
 * total without forcing a collection, so the figure can include garbage not yet collected.
 * ComputeRange scans a query result's MemoryUse values in one pass and hands the two bounds to
 * MemoryUseRange. That range tests values against the bounds inclusively and enumerates just those
 * two bounds.
 */
using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// Bytes of managed memory in use when a frame was traced.
    /// </summary>
    public readonly struct MemoryUse : IComparable<MemoryUse>, IEquatable<MemoryUse>
    {
        public static MemoryUse Zero { get; } = new MemoryUse(0L);

        public long Bytes { get; }

        public MemoryUse(long bytes) => Bytes = bytes;

        public static bool operator <(MemoryUse l, MemoryUse r) => l.Bytes < r.Bytes;
        public static bool operator >(MemoryUse l, MemoryUse r) => l.Bytes > r.Bytes;

        public int CompareTo(MemoryUse other) => Bytes.CompareTo(other.Bytes);

        public bool Equals(MemoryUse other) => Bytes == other.Bytes;

        public override bool Equals(object obj) => obj is MemoryUse other && Equals(other);

        public override int GetHashCode() => Bytes.GetHashCode();

        public override string ToString() => string.Format("{0} bytes", Bytes);
    }

    /// <summary>
    /// Records the managed memory in use at each traced frame.
    /// </summary>
    public sealed class MemoryUseMeasure : LinearMeasure<MemoryUse, MemoryUseRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Memory Use", "teltera.traceMemory.usage");

        public MemoryUseMeasure()
            : base(MemoryUse.Zero)
        {

        }

        /// <summary>
        /// Passing false makes GC.GetTotalMemory return at once instead of collecting first.
        /// </summary>
        public override MemoryUse Compute(ExecFrame frame) => new MemoryUse(GC.GetTotalMemory(false));

        public override MemoryUseRange ComputeRange(IQueryResult results)
        {
            var min = m_zero;
            var max = m_zero;
            // The first flag makes the first value seed both bounds, so a result with no values
            // leaves min and max at m_zero. Example: 300, 100, 200 give min 100 (from the second
            // value) and max 300 (from the first).
            var first = true;

            foreach (var use in results.GetValues<MemoryUseMeasure, MemoryUse>())
            {
                if (first || use < min)
                {
                    min = use;
                }

                if (first || use > max)
                {
                    max = use;
                }

                first = false;
            }

            return new MemoryUseRange(min, max);
        }
    }

    public sealed class MemoryUseRange : LinearRange<MemoryUse>
    {
        public MemoryUseRange(MemoryUse min, MemoryUse max)
            : base(min, max)
        {

        }

        /// <summary>
        /// Both ends are inclusive: with Min 100 and Max 300, both 100 and 300 are contained, while
        /// 99 is not.
        /// </summary>
        public override bool Contains(MemoryUse value) => !(value < Min) && !(value > Max);

        /// <summary>
        /// Yields exactly two values, Min then Max, not every value between them.
        /// </summary>
        public override IEnumerator<MemoryUse> GetEnumerator()
        {
            yield return Min;
            yield return Max;
        }
    }
}
