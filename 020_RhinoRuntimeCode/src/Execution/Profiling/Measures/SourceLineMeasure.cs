/*
 * Stamps each traced frame with the line number its code reference points at, and gathers which
 * lines were seen. Compute reads the line from the frame's reference position, adds it to the base
 * class's m_uniques collection and returns it, and Reset empties that collection. ComputeRange
 * collects a query result's SourceLine values into a SourceLineRange, passing SourceLine.Empty to
 * the base range. Contains on that range tests exact membership.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// Line number in its source a frame ran at.
    /// </summary>
    public readonly struct SourceLine : IComparable<SourceLine>, IEquatable<SourceLine>
    {
        /// <summary>
        /// default(SourceLine) has Value 0, the same value Compute gives a frame that has no
        /// position.
        /// </summary>
        public static SourceLine Empty { get; } = default(SourceLine);

        public int Value { get; }

        public SourceLine(int value) => Value = value;

        public int CompareTo(SourceLine other) => Value.CompareTo(other.Value);

        public bool Equals(SourceLine other) => Value == other.Value;

        public override bool Equals(object obj) => obj is SourceLine other && Equals(other);

        public override int GetHashCode() => Value.GetHashCode();

        public override string ToString() => string.Format("SourceLine({0})", Value);
    }

    /// <summary>
    /// Records the source line of each traced frame.
    /// </summary>
    public sealed class SourceLineMeasure : IdentityMeasure<SourceLine, SourceLineRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Source Line", "teltera.traceSourceLine.identity");

        public override SourceLine Compute(ExecFrame frame)
        {
            var result = new SourceLine(frame.Reference.Position?.LineNumber ?? 0);

            m_uniques.Add(result);

            return result;
        }

        public override void Reset() => m_uniques.Clear();

        public override SourceLineRange ComputeRange(IQueryResult results) =>
            new SourceLineRange(results.GetValues<SourceLineMeasure, SourceLine>());
    }

    public sealed class SourceLineRange : IdentityRange<SourceLine>
    {
        public SourceLineRange(IEnumerable<SourceLine> lines)
            : base(lines, SourceLine.Empty)
        {

        }

        public override bool Contains(SourceLine value) => Ids.Contains(value);
    }
}
