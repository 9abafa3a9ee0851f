/*
 * Tags each traced frame with the identity of the context it ran in, and gathers which contexts
 * were seen. ContextMeasure.Compute wraps the frame's ContextId and adds it to the m_uniques
 * collection held by the base class, and Reset empties that collection. ComputeRange builds a
 * ContextRange from the ContextId values a query result holds, and passes ContextId.Empty to the
 * base range. ContextRange.Contains is true only for identities that are among its Ids.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// Wraps the identity of the execution context a frame ran in.
    /// </summary>
    public readonly struct ContextId : IEquatable<ContextId>
    {
        public static ContextId Empty { get; } = new ContextId(ContextIdentity.Empty);

        public ContextIdentity Value { get; }

        public ContextId(ContextIdentity value) => Value = value;

        public static implicit operator ContextIdentity(ContextId id) => id.Value;

        public static implicit operator ContextId(ContextIdentity id) => new ContextId(id);

        /// <summary>
        /// The static object.Equals compares the two identities and also copes with a null Value on
        /// either side.
        /// </summary>
        public bool Equals(ContextId other) => Equals(Value, other.Value);

        public override bool Equals(object obj) => obj is ContextId other && Equals(other);

        /// <summary>
        /// A null Value hashes to 0 instead of throwing.
        /// </summary>
        public override int GetHashCode() => Value?.GetHashCode() ?? 0;

        public override string ToString() => string.Format("ContextId({0})", Value);
    }

    /// <summary>
    /// Records the execution context of each traced frame.
    /// </summary>
    public sealed class ContextMeasure : IdentityMeasure<ContextId, ContextRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Context", "teltera.traceContext.identity");

        public override ContextId Compute(ExecFrame frame)
        {
            var result = new ContextId(frame.ContextId);

            m_uniques.Add(result);

            return result;
        }

        public override void Reset() => m_uniques.Clear();

        /// <summary>
        /// The range is built from the query's own values, not from m_uniques, so it covers only
        /// the frames that this query result holds.
        /// </summary>
        public override ContextRange ComputeRange(IQueryResult results) =>
            new ContextRange(results.GetValues<ContextMeasure, ContextId>());
    }

    public sealed class ContextRange : IdentityRange<ContextId>
    {
        public ContextRange(IEnumerable<ContextId> contexts)
            : base(contexts, ContextId.Empty)
        {

        }

        public override bool Contains(ContextId value) => Ids.Contains(value);
    }
}
