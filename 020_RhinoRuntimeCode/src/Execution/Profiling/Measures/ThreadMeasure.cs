/*
 * Stamps each traced frame with the managed id of its thread, and gathers which threads were seen.
 * Compute takes ManagedThreadId from the frame's thread, or -1 when the frame has none. It adds
 * the result to the base class's m_uniques collection and returns it, and Reset empties that
 * collection. ComputeRange gathers a query result's ThreadId values into a ThreadRange.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// Managed id of the thread a frame ran on; -1 when unknown.
    /// </summary>
    public readonly struct ThreadId : IEquatable<ThreadId>
    {
        /// <summary>
        /// Empty is -1, not the default: default(ThreadId) has Value 0 and is not equal to Empty.
        /// </summary>
        public static ThreadId Empty { get; } = new ThreadId(-1);

        public int Value { get; }

        public ThreadId(int value) => Value = value;

        public bool Equals(ThreadId other) => Value == other.Value;

        public override bool Equals(object obj) => obj is ThreadId other && Equals(other);

        public override int GetHashCode() => Value.GetHashCode();

        public override string ToString() => string.Format("ThreadId({0})", Value);
    }

    /// <summary>
    /// Records the thread of each traced frame.
    /// </summary>
    public sealed class ThreadMeasure : IdentityMeasure<ThreadId, ThreadRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Thread", "teltera.traceThread.identity");

        public override ThreadId Compute(ExecFrame frame)
        {
            // A frame without a thread gets -1, so it equals ThreadId.Empty.
            var result = new ThreadId(frame.ThreadId?.ManagedThreadId ?? -1);

            m_uniques.Add(result);

            return result;
        }

        public override void Reset() => m_uniques.Clear();

        public override ThreadRange ComputeRange(IQueryResult results) =>
            new ThreadRange(results.GetValues<ThreadMeasure, ThreadId>());
    }

    public sealed class ThreadRange : IdentityRange<ThreadId>
    {
        public ThreadRange(IEnumerable<ThreadId> threads)
            : base(threads, ThreadId.Empty)
        {

        }

        public override bool Contains(ThreadId value) => Ids.Contains(value);
    }
}
