/*
 * Represents a point in elapsed time as a count of ticks, with value equality, ordering and tick
 * arithmetic. Conversion to and from TimeSpan treats each tick as a TimeSpan tick of 100
 * nanoseconds, and ToString prints the value in milliseconds.
 */
using System;

namespace Rhino.Runtime.Code.Execution.Profiling.Measures
{
    /// <summary>
    /// A point in time on the profiler's stopwatch, counted in ticks from the start of a run.
    /// </summary>
    public readonly struct TimeStamp : IEquatable<TimeStamp>, IComparable<TimeStamp>
    {
        public static TimeStamp Zero { get; } = new TimeStamp(0L);

        public long Ticks { get; }

        public TimeStamp(long ticks) => Ticks = ticks;

        /// <summary>
        /// Keeps the ticks of elapsed unchanged, so TimeSpan.FromMilliseconds(2) becomes 20000
        /// ticks.
        /// </summary>
        public TimeStamp(TimeSpan elapsed) : this(elapsed.Ticks) { }

        public TimeSpan ToTimeSpan() => new TimeSpan(Ticks);

        public static TimeStamp operator +(TimeStamp l, TimeStamp r) => new TimeStamp(l.Ticks + r.Ticks);
        public static TimeStamp operator -(TimeStamp l, TimeStamp r) => new TimeStamp(l.Ticks - r.Ticks);
        /// <summary>
        /// Adds a raw tick count: Zero plus 10000 ticks is 1 ms.
        /// </summary>
        public static TimeStamp operator +(TimeStamp l, long ticks) => new TimeStamp(l.Ticks + ticks);

        public static bool operator <(TimeStamp l, TimeStamp r) => l.Ticks < r.Ticks;
        public static bool operator >(TimeStamp l, TimeStamp r) => l.Ticks > r.Ticks;
        public static bool operator <=(TimeStamp l, TimeStamp r) => l.Ticks <= r.Ticks;
        public static bool operator >=(TimeStamp l, TimeStamp r) => l.Ticks >= r.Ticks;
        public static bool operator ==(TimeStamp l, TimeStamp r) => l.Ticks == r.Ticks;
        public static bool operator !=(TimeStamp l, TimeStamp r) => l.Ticks != r.Ticks;

        public int CompareTo(TimeStamp other) => Ticks.CompareTo(other.Ticks);
        public bool Equals(TimeStamp other) => Ticks == other.Ticks;
        public override bool Equals(object obj) => obj is TimeStamp other && Equals(other);
        public override int GetHashCode() => Ticks.GetHashCode();

        /// <summary>
        /// Prints at most three decimals and uses the current culture's decimal separator: 15000
        /// ticks print as "1.5 ms" and 20000 ticks as "2 ms".
        /// </summary>
        public override string ToString() => ToTimeSpan().TotalMilliseconds.ToString("0.###") + " ms";
    }
}
