/*
 * Filter that selects TimeStamp values by a TimeStampRange, built on LinearFilterRange. None wraps
 * the Empty range, which runs from Zero to Zero.
 */
using Rhino.Runtime.Code.Execution.Profiling.Queries;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    public sealed class TimeStampFilter : LinearFilterRange<TimeStamp, TimeStampRange>
    {
        #region Static Properties

        public static TimeStampFilter None { get; } = new TimeStampFilter(TimeStampRange.Empty);

        #endregion

        #region Constructor

        public TimeStampFilter(TimeStampRange range)
            : base(range)
        {

        }

        #endregion
    }
}
