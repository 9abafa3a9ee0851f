/*
 * Stamps each traced frame with the Uri of the source it ran in, and gathers which sources were
 * seen. Compute wraps the frame reference's Uri, adds it to the base class's m_uniques collection
 * and returns it, and Reset empties that collection. ComputeRange gathers a query result's
 * SourceId values into a SourceRange, passing SourceId.Empty to the base range.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// The source (script) a frame ran in, by its uri.
    /// </summary>
    public readonly struct SourceId : IEquatable<SourceId>
    {
        /// <summary>
        /// default(SourceId) has a null Value, and a frame whose reference has no Uri gets a
        /// SourceId equal to it.
        /// </summary>
        public static SourceId Empty { get; } = default(SourceId);

        public Uri Value { get; }

        public SourceId(Uri value) => Value = value;

        /// <summary>
        /// object.Equals allows either Uri to be null, and two null Values count as equal.
        /// </summary>
        public bool Equals(SourceId other) => Equals(Value, other.Value);

        public override bool Equals(object obj) => obj is SourceId other && Equals(other);

        public override int GetHashCode() => Value?.GetHashCode() ?? 0;

        public override string ToString() => string.Format("SourceId({0})", Value);
    }

    /// <summary>
    /// Records the source of each traced frame.
    /// </summary>
    public sealed class SourceMeasure : IdentityMeasure<SourceId, SourceRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Source", "teltera.traceSource.identity");

        public override SourceId Compute(ExecFrame frame)
        {
            var result = new SourceId(frame.Reference.Uri);

            m_uniques.Add(result);

            return result;
        }

        public override void Reset() => m_uniques.Clear();

        public override SourceRange ComputeRange(IQueryResult results) =>
            new SourceRange(results.GetValues<SourceMeasure, SourceId>());
    }

    public sealed class SourceRange : IdentityRange<SourceId>
    {
        public SourceRange(IEnumerable<SourceId> sources)
            : base(sources, SourceId.Empty)
        {

        }

        public override bool Contains(SourceId value) => Ids.Contains(value);
    }
}
