/*
 * Max and Sum helpers over sequences of TimeStamp values, each a single pass that starts from
 * TimeStamp.Zero.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    public static class TimeStampExtensions
    {
        public static TimeStamp Max(this IEnumerable<TimeStamp> timeStamps)
        {
            // Starting at Zero means an empty sequence yields Zero, and only stamps greater than
            // Zero can replace it.
            var max = TimeStamp.Zero;

            foreach (var stamp in timeStamps)
            {
                if (stamp > max)
                {
                    max = stamp;
                }
            }

            return max;
        }

        public static TimeStamp Sum(this IEnumerable<TimeStamp> timeStamps)
        {
            // An empty sequence sums to Zero.
            var sum = TimeStamp.Zero;

            foreach (var stamp in timeStamps)
            {
                sum += stamp;
            }

            return sum;
        }
    }
}
