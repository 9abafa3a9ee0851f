/*
 * Numbers profiled runs and stamps each traced frame with the run it belongs to. RunMeasure keeps
 * a counter that Begin raises by one, and Reset returns it to zero while also clearing the seen
 * runs. Compute reads the counter through Current, so Begin must be called before a run's frames
 * are traced. ComputeRange gathers the RunId values of a query result into a RunRange, and
 * RunFilter wraps a single RunId.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// Number of a profiled run, counted from one since the last reset.
    /// </summary>
    public readonly struct RunId : IComparable<RunId>, IEquatable<RunId>
    {
        /// <summary>
        /// The default RunId has Value 0, which is the counter's value before any Begin.
        /// </summary>
        public static RunId Empty { get; } = default(RunId);

        public int Value { get; }

        public RunId(int value) => Value = value;

        public static explicit operator RunId(int run) => new RunId(run);

        public static explicit operator int(RunId run) => run.Value;

        public int CompareTo(RunId other) => Value.CompareTo(other.Value);

        public bool Equals(RunId other) => Value == other.Value;

        public override bool Equals(object obj) => obj is RunId other && Equals(other);

        public override int GetHashCode() => Value.GetHashCode();

        public override string ToString() => string.Format("RunId({0})", Value);
    }

    /// <summary>
    /// Records the run each traced frame belongs to. Every Begin starts a new run.
    /// </summary>
    public sealed class RunMeasure : IdentityMeasure<RunId, RunRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Run", "teltera.traceRun.identity");

        /// <summary>
        /// Starts at 0; the first Begin makes it 1, so runs are numbered 1, 2, 3 and so on until
        /// Reset.
        /// </summary>
        int _run;

        /// <summary>
        /// The run now being recorded.
        /// </summary>
        public RunId Current => new RunId(_run);

        public override void Begin() => _run++;

        public override void Reset()
        {
            _run = 0;
            m_uniques.Clear();
        }

        /// <summary>
        /// A frame traced before any Begin gets RunId 0, which equals RunId.Empty.
        /// </summary>
        public override RunId Compute(ExecFrame frame)
        {
            var result = Current;

            m_uniques.Add(result);

            return result;
        }

        public override RunRange ComputeRange(IQueryResult results) =>
            new RunRange(results.GetValues<RunMeasure, RunId>());
    }

    public sealed class RunRange : IdentityRange<RunId>
    {
        public RunRange(IEnumerable<RunId> runs)
            : base(runs, RunId.Empty)
        {

        }

        /// <summary>
        /// Membership is exact: a range built from runs 1 and 3 does not contain run 2.
        /// </summary>
        public override bool Contains(RunId value) => Ids.Contains(value);
    }

    public sealed class RunFilter : IdentityFilterValue<RunId>
    {
        public RunFilter(RunId run)
            : base(run)
        {

        }
    }
}
