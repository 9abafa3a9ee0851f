/*
 * Inclusive range of TimeStamp values from Min to Max. It can be shifted by a TimeStamp and
 * enumerated in steps of one, and Empty is the Zero..Zero range.
 */
using System.Collections;
using System.Collections.Generic;

using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    public sealed class TimeStampRange : LinearRange<TimeStamp>
    {
        #region Static Properties

        public static TimeStampRange Empty { get; } = new TimeStampRange(TimeStamp.Zero, TimeStamp.Zero);

        #endregion

        #region Constructor

        public TimeStampRange(TimeStamp min, TimeStamp max)
            : base(min, max)
        {

        }

        #endregion

        #region Methods

        /// <summary>
        /// Both ends are inclusive, so the range 2..5 contains both 2 and 5.
        /// </summary>
        public override bool Contains(TimeStamp value) => value >= Min && value <= Max;

        /// <summary>
        /// Shifts both ends by the same amount and keeps the width: 2..5 plus 3 gives 5..8.
        /// </summary>
        public static TimeStampRange operator +(TimeStampRange l, TimeStamp r) => new TimeStampRange(l.Min + r, l.Max + r);

        public static TimeStampRange operator -(TimeStampRange l, TimeStamp r) => new TimeStampRange(l.Min - r, l.Max - r);

        #endregion

        #region IEnumerable<TimeStamp> Members

        public override IEnumerator<TimeStamp> GetEnumerator() => new Enumerator(this);

        #endregion

        #region TimeStampRange Enumerator

        /// <summary>
        /// Walks from Min to Max by repeatedly adding 1 to the current stamp, tracking whether the
        /// first value has been produced yet.
        /// </summary>
        class Enumerator : IEnumerator<TimeStamp>
        {
            #region Members

            readonly TimeStampRange _range;

            bool _started;

            #endregion

            #region Constructors

            public Enumerator(TimeStampRange range)
            {
                _range = range;
            }

            #endregion

            #region IEnumerator<T> Members

            public TimeStamp Current { get; private set; } = TimeStamp.Zero;

            object IEnumerator.Current => Current;

            #endregion

            #region Methods

            public bool MoveNext()
            {
                // The first call yields Min and later calls yield the previous value plus 1. For
                // 2..4 the sequence is 2, 3, 4, and a range whose Min is above Max yields nothing.
                var next = _started ? Current + 1 : _range.Min;

                if(next <= _range.Max)
                {
                    Current = next;
                    _started = true;

                    return true;
                }

                return false;
            }

            /// <summary>
            /// Clearing the started flag makes the next MoveNext begin again at Min.
            /// </summary>
            public void Reset() { Current = TimeStamp.Zero; _started = false; }

            public void Dispose() { }

            #endregion
        }

        #endregion
    }
}
