/*
 * Measures elapsed time as TimeStamp values from one Stopwatch and tracks, for each execution
 * context, a span from when the context was first begun to when it was last updated. Begin starts
 * the stopwatch and BeginContext opens a context's span. Each Compute for a frame returns the
 * current elapsed time and stretches that frame's context span, EndContext stretches the span once
 * more, and End stops and resets the stopwatch. ComputeRange reduces the stamps stored in a result
 * to a min/max range, while the ComputeRangeByContext overloads read the tracked per-context spans
 * instead.
 */
using Rhino.Runtime.Code.Execution.Profiling.Measures;
using System.Collections.Concurrent;
using System.Diagnostics;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    public sealed class TimeStampMeasure : LinearMeasureByContext<TimeStamp, TimeStampRange>
    {
        #region Members

        public override MeasureIdentity Id { get; } = new MeasureIdentity("TimeStamp", "teltera.traceTimestamp.usage");

        /// <summary>
        /// Owns both the stopwatch and the per-context spans. Every hook below delegates to it, and
        /// End stops the stopwatch but leaves the recorded spans in place.
        /// </summary>
        private readonly ContextTimer _timer = new ContextTimer();

        #endregion

        #region Constructor

        public TimeStampMeasure()
            : base(TimeStamp.Zero)
        {

        }

        #endregion

        #region Methods

        public override void Begin() => _timer.Start();

        public override void BeginContext(ContextIdentity context) => _timer.Start(context);

        /// <summary>
        /// The span is looked up by the frame's context id. A frame whose context was never begun
        /// still gets the elapsed time, but no span is recorded for it.
        /// </summary>
        public override TimeStamp Compute(ExecFrame frame) => _timer.Update(frame.ContextId);

        /// <summary>
        /// Only moves the span's end. The context is never removed, so a later BeginContext for it
        /// keeps the original start.
        /// </summary>
        public override void EndContext(ContextIdentity context) => _timer.Update(context);

        /// <summary>
        /// Stopping also zeroes elapsed time, so stamps from a later run count from zero again
        /// while spans from earlier runs remain.
        /// </summary>
        public override void End() => _timer.Stop();

        /// <summary>
        /// Single pass that seeds min and max from the first stamp. An empty result gives
        /// Zero..Zero. Example: stamps 5, 3, 9 give min=max=5, then min=3, then max=9, so the range
        /// is 3..9.
        /// </summary>
        public override TimeStampRange ComputeRange(IQueryResult results)
        {
            var min = TimeStamp.Zero;
            var max = TimeStamp.Zero;
            var first = true;

            foreach(var stamp in results.GetValues<TimeStampMeasure, TimeStamp>())
            {
                if(first)
                {
                    min = stamp;
                    max = stamp;
                    first = false;
                }
                else if(stamp > max)
                {
                    max = stamp;
                }
                else if(stamp < min)
                {
                    min = stamp;
                }
            }

            return new TimeStampRange(min, max);
        }

        /// <summary>
        /// Returns the tracked span for one context, or Empty (Zero..Zero) if that context was
        /// never begun.
        /// </summary>
        public TimeStampRange ComputeRangeByContext(ContextIdentity context) =>
            _timer.TryGetRange(context, out var range) ? range : TimeStampRange.Empty;

        /// <summary>
        /// Unions the tracked spans of the contexts found in the result's context range, taking the
        /// earliest start and the latest end.
        /// </summary>
        public TimeStampRange ComputeRangeByContext(IQueryResult results)
        {
            var min = TimeStamp.Zero;
            var max = TimeStamp.Zero;

            // Empty is returned when the result has no ContextMeasure or its range is null. A
            // context range whose contexts have no tracked spans still builds Zero..Zero below.
            var contextMeasure = results.GetMeasure<ContextMeasure>();

            if(contextMeasure != null)
            {
                var contextRange = contextMeasure.ComputeRange(results);

                if(contextRange != null)
                {
                    foreach (ContextId id in contextRange)
                    {
                        if (_timer.TryGetRange(id, out var valueRange))
                        {
                            // A min still at Zero counts as unset, so the span's Min is taken
                            // directly; otherwise only a smaller Min replaces it. Example: spans
                            // 3..5 then 1..8 give min 1 and max 8.
                            if (min > TimeStamp.Zero)
                            {
                                if (valueRange.Min < min)
                                {
                                    min = valueRange.Min;
                                }
                            }
                            else
                            {
                                min = valueRange.Min;
                            }

                            if (valueRange.Max > max)
                            {
                                max = valueRange.Max;
                            }
                        }
                    }

                    return new TimeStampRange(min, max);
                }
            }

            return TimeStampRange.Empty;
        }

        #endregion

        #region Nested Classes

        /// <summary>
        /// Pairs a Stopwatch with a concurrent map from each context to its first-to-latest time
        /// span.
        /// </summary>
        sealed class ContextTimer
        {
            #region Members

            readonly Stopwatch _stopwatch = new Stopwatch();

            readonly ConcurrentDictionary<ContextIdentity, TimeStampRange> _ranges = new ConcurrentDictionary<ContextIdentity, TimeStampRange>();

            #endregion

            /// <summary>
            /// Elapsed time wrapped as a TimeStamp. It is zero before the first Start and after
            /// Stop, because Stop also resets the stopwatch.
            /// </summary>
            public TimeStamp Now() => new TimeStamp(_stopwatch.Elapsed);

            #region Methods

            public void Start() => _stopwatch.Start();

            public void Start(ContextIdentity context)
            {
                // An already-open context keeps its original start, so repeated BeginContext calls
                // do not move it.
                if(_ranges.ContainsKey(context))
                {
                    return;
                }

                var now = Now();

                // A new span starts and ends at the same instant until Update extends it.
                _ranges[context] = new TimeStampRange(now, now);
            }

            public TimeStamp Update(ContextIdentity context)
            {
                var now = Now();

                // Contexts without a span are not added here, but the elapsed time is still
                // returned to the caller.
                if (_ranges.TryGetValue(context, out var range))
                {
                    _ranges[context] = new TimeStampRange(range.Min, now);
                }

                return now;
            }

            public void Stop()
            {
                _stopwatch.Stop();
                // Reset zeroes Elapsed so the next Start counts from zero.
                _stopwatch.Reset();
            }

            public bool TryGetRange(ContextIdentity context, out TimeStampRange value) => _ranges.TryGetValue(context, out value);

            /// <summary>
            /// Clears the spans only; the stopwatch is left as it is.
            /// </summary>
            public void Reset() => _ranges.Clear();

            #endregion
        }

        #endregion
    }
}
