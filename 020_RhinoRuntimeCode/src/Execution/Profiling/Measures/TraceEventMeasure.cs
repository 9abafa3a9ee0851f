/*
 * Profiles which kind of execution event, such as call, line, return or exception, each frame
 * reports. TraceEvent wraps an ExecEvent value, and its comparison, equality and hashing all defer
 * to the enum. TraceEventMeasure computes a TraceEvent per frame, records it in the inherited
 * m_uniques, and reduces a result's values to the distinct events it holds. TraceEventRange stores
 * events as Ids and enumerates them in that order. TraceEventFilter and TraceEventRangeFilter are
 * built from one event or from a range of events.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// Value type around ExecEvent whose ordering follows the enum's underlying values.
    /// </summary>
    public struct TraceEvent : IComparable<TraceEvent>, IEquatable<TraceEvent>
    {
        #region Static Properties

        /// <summary>
        /// default(TraceEvent) holds the ExecEvent whose underlying value is 0, so Empty equals any
        /// TraceEvent built from that member.
        /// </summary>
        static readonly TraceEvent _empty = default(TraceEvent);

        public static TraceEvent Empty => _empty;

        public static TraceEvent Call { get; } = new TraceEvent(ExecEvent.Call);

        public static TraceEvent Exception { get; } = new TraceEvent(ExecEvent.Exception);

        public static TraceEvent Line { get; } = new TraceEvent(ExecEvent.Line);

        public static TraceEvent Return { get; } = new TraceEvent(ExecEvent.Return);

        #endregion

        #region Properties

        public ExecEvent Value { get; }

        #endregion

        #region Constructor

        public TraceEvent(ExecEvent value)
        {
            Value = value;
        }

        #endregion

        #region Methods

        public static bool operator >(TraceEvent l, TraceEvent r) => l.Value > r.Value;

        public static bool operator >=(TraceEvent l, TraceEvent r) => l.Value >= r.Value;

        public static bool operator <(TraceEvent l, TraceEvent r) => l.Value < r.Value;

        public static bool operator <=(TraceEvent l, TraceEvent r) => l.Value <= r.Value;

        public static bool operator ==(TraceEvent l, TraceEvent r) => l.Value == r.Value;

        public static bool operator !=(TraceEvent l, TraceEvent r) => l.Value != r.Value;

        /// <summary>
        /// Implicit conversions in both directions let an ExecEvent be passed wherever a TraceEvent
        /// is expected, and the reverse.
        /// </summary>
        public static implicit operator ExecEvent(TraceEvent traceEvent) => traceEvent.Value;

        public static implicit operator TraceEvent(ExecEvent eventKind) => new TraceEvent(eventKind);

        #endregion

        #region IComparable<TraceEvent> Members

        public int CompareTo(TraceEvent other) => Value.CompareTo(other.Value);

        #endregion

        #region IEquatable<TraceEvent> Members

        /// <summary>
        /// Equals, ==, != and GetHashCode all use Value alone, which lets TraceEvents serve as
        /// HashSet keys in ComputeRange.
        /// </summary>
        public bool Equals(TraceEvent other) => Value == other.Value;

        public override bool Equals(object obj) => obj is TraceEvent other && Equals(other);

        public override int GetHashCode() => Value.GetHashCode();

        public override string ToString() => string.Format("TraceEvent({0})", Value);

        #endregion
    }

    /// <summary>
    /// Measure whose value for each frame is the frame's event kind.
    /// </summary>
    public sealed class TraceEventMeasure : IdentityMeasure<TraceEvent, TraceEventRange>
    {
        public override MeasureIdentity Id { get; } = new MeasureIdentity("Trace Event", "teltera.traceEvent.identity");

        /// <summary>
        /// Every member of ExecEvent in Enum.GetValues order, whether or not it was observed,
        /// unlike ComputeRange, which holds only the events seen in a result.
        /// </summary>
        public TraceEventRange PossibleValues { get; } =
            new TraceEventRange(Enum.GetValues(typeof(ExecEvent)).Cast<ExecEvent>().Select(e => new TraceEvent(e)).ToArray());

        public override TraceEvent Compute(ExecFrame frame)
        {
            var result = new TraceEvent(frame.Event);

            // Computing has a side effect: each event is also added to m_uniques, inherited from
            // the base type.
            m_uniques.Add(result);

            return result;
        }

        public override TraceEventRange ComputeRange(IQueryResult results)
        {
            // The HashSet drops duplicates, so events Line, Line, Call, Return yield a range of
            // three. Their order comes from the HashSet.
            var range = new HashSet<TraceEvent>();

            foreach(var value in results.GetValues<TraceEventMeasure, TraceEvent>())
            {
                range.Add(value);
            }

            return new TraceEventRange(range);
        }
    }

    /// <summary>
    /// Range over a fixed set of events, with TraceEvent.Empty passed to the base alongside them.
    /// </summary>
    public sealed class TraceEventRange : IdentityRange<TraceEvent>
    {
        public TraceEventRange(IEnumerable<TraceEvent> events)
            : base(events, TraceEvent.Empty)
        {

        }

        /// <summary>
        /// Membership is exact equality on Value against the stored Ids.
        /// </summary>
        public override bool Contains(TraceEvent value) => Ids.Contains(value);

        public override IEnumerator<TraceEvent> GetEnumerator() => new Enumerator(this);

        class Enumerator : IEnumerator<TraceEvent>
        {
            readonly TraceEventRange _range;

            /// <summary>
            /// -1 means before the first element. MoveNext increments before reading, so the first
            /// call reads index 0.
            /// </summary>
            int _position = -1;

            public Enumerator(TraceEventRange range)
            {
                _range = range;
            }

            public TraceEvent Current { get; private set; } = TraceEvent.Empty;

            object System.Collections.IEnumerator.Current => Current;

            public bool MoveNext()
            {
                _position++;

                if(_position < _range.Ids.Length)
                {
                    Current = _range.Ids[_position];

                    return true;
                }


                return false;
            }

            public void Reset() => Current = TraceEvent.Empty;

            public void Dispose() { }
        }
    }

    /// <summary>
    /// Filter for a single event. The four statics cover the Call, Exception, Line and Return
    /// kinds.
    /// </summary>
    public sealed class TraceEventFilter : IdentityFilterValue<TraceEvent>
    {
        public static TraceEventFilter Call { get; } = new TraceEventFilter((TraceEvent)ExecEvent.Call);

        public static TraceEventFilter Exception { get; } = new TraceEventFilter((TraceEvent)ExecEvent.Exception);

        public static TraceEventFilter Line { get; } = new TraceEventFilter((TraceEvent)ExecEvent.Line);

        public static TraceEventFilter Return { get; } = new TraceEventFilter((TraceEvent)ExecEvent.Return);

        public TraceEventFilter(TraceEvent traceEvent)
            : base(traceEvent)
        {

        }
    }

    /// <summary>
    /// Filter built from a TraceEventRange rather than from one event.
    /// </summary>
    public sealed class TraceEventRangeFilter : IdentityFilterRange<TraceEvent, TraceEventRange>
    {
        public TraceEventRangeFilter(TraceEventRange range)
            : base(range)
        {

        }
    }
}
