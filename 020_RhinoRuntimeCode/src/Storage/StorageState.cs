/*
 * Snapshot of storage at a Uri: the data, the event that produced it, and a whole-second UTC time
 * stamp taken when the snapshot is built. Init gives a starting state with empty data.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class StorageState : IEquatable<StorageState>
    {
        #region static
        public static StorageState Init(Uri uri) => new(uri, StorageData.Empty, StorageEvent.Init);
        #endregion

        #region properties
        public Uri Uri { get; }
        public StorageTimeStamp TimeStamp { get; }
        public StorageEvent Event { get; }
        public StorageData Data { get; }
        #endregion

        #region constructors
        public StorageState(Uri uri, StorageData data, StorageEvent stateEvent)
        {
            // Both the Uri and the data must be non-null; the event value is not checked.
            if (uri is null) throw new ArgumentNullException(nameof(uri));
            if (data is null) throw new ArgumentNullException(nameof(data));

            // The time comes from the clock, so the caller cannot choose the stamp.
            TimeStamp = StorageTimeStamp.Now;
            Uri = uri;
            Event = stateEvent;
            Data = data;
        }
        #endregion

        #region operators
        public static bool operator !=(StorageState left, StorageState right) => !(left == right);
        public static bool operator ==(StorageState left, StorageState right)
        {
            if (left is not null) return left.Equals(right);
            return right is null;
        }
        #endregion

        #region IEquatable
        public virtual bool Equals(StorageState other)
        {
            if (other is null) return false;

            // Uri is not compared, and data compares by MD5 signature, so states built in the same
            // second with the same event and bytes are equal.
            return TimeStamp == other.TimeStamp
                && Event == other.Event
                && Data.Equals(other.Data);
        }
        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;

            return Equals(obj as StorageState);
        }
        public override int GetHashCode()
        {
            return Uri.GetHashCode();
        }
        #endregion

        #region methods
        public override string ToString() => TimeStamp.ToString();
        #endregion
    }
}
