/*
 * Wraps a DateTime cut down to whole seconds, keeping its Kind, and exposes its date parts,
 * formatting, ordering and equality. Now takes the current time in UTC.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Timestamp to the closest second, which is to the closest 10000000 ticks.
    /// </summary>
    public readonly struct StorageTimeStamp :
        IFormattable, IComparable, IComparable<StorageTimeStamp>, IEquatable<StorageTimeStamp>
    {
        private readonly DateTime _timestamp;
        public static StorageTimeStamp Now => new(DateTime.Now.ToUniversalTime());
        public StorageTimeStamp(DateTime timestamp)
        {
            // Drops the sub-second ticks: 12,345,678 ticks minus (12,345,678 % 10,000,000) gives
            // 10,000,000, exactly one second.
            _timestamp = new DateTime(timestamp.Ticks - (timestamp.Ticks % TimeSpan.TicksPerSecond), timestamp.Kind);
        }

        public DateTime Date => _timestamp.Date;
        public int Year => _timestamp.Year;
        public int Month => _timestamp.Month;
        public int Day => _timestamp.Day;
        public int DayOfYear => _timestamp.DayOfYear;
        public DayOfWeek DayOfWeek => _timestamp.DayOfWeek;
        public TimeSpan TimeOfDay => _timestamp.TimeOfDay;
        public int Hour => _timestamp.Hour;
        public int Minute => _timestamp.Minute;

        public string ToString(string format, IFormatProvider formatProvider)
        {
            return _timestamp.ToString(format, formatProvider);
        }

        public static bool operator ==(StorageTimeStamp l, StorageTimeStamp r) => l.Equals(r);
        public static bool operator !=(StorageTimeStamp l, StorageTimeStamp r) => !l.Equals(r);

        /// <summary>
        /// Ordering and equality use the truncated value, so two times within the same second
        /// compare equal.
        /// </summary>
        public int CompareTo(StorageTimeStamp other) => _timestamp.CompareTo(other._timestamp);

        /// <summary>
        /// Other objects go to DateTime comparison, so a DateTime argument is compared against the
        /// truncated value.
        /// </summary>
        public int CompareTo(object obj) => obj is StorageTimeStamp other ? CompareTo(other) : _timestamp.CompareTo(obj);

        public bool Equals(StorageTimeStamp other) => _timestamp.Equals(other._timestamp);

        /// <summary>
        /// A plain DateTime argument is equal only when it matches the truncated value, which needs
        /// it to have no sub-second part.
        /// </summary>
        public override bool Equals(object obj) => obj is StorageTimeStamp other ? Equals(other) : _timestamp.Equals(obj);

        public override int GetHashCode() => _timestamp.GetHashCode();

        public override string ToString() => _timestamp.ToString();
    }
}
