/*
 * Event arguments for storage changes: a change kind with the affected Uri. Subclasses fix the
 * kind and add either the read-only flag before and after, or the new Uri of a rename. A further
 * variant carries the previously set storage.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class StorageChangedEventArgs : EventArgs
    {
        public StorageChangeKind Kind { get; }
        public Uri Uri { get; }

        public StorageChangedEventArgs(StorageChangeKind kind, Uri uri)
        {
            Kind = kind;
            Uri = uri;
        }
    }

    public class StorageReadOnlyChangedEventArgs : StorageChangedEventArgs
    {
        public bool Before { get; }
        public bool After { get; }
        public StorageReadOnlyChangedEventArgs(Uri uri, bool before, bool after) : base(StorageChangeKind.ReadOnlyChanged, uri)
        {
            Before = before;
            After = after;
        }
    }

    public class StorageRenamedEventArgs : StorageChangedEventArgs
    {
        public Uri RenamedUri { get; }
        /// <summary>
        /// Uri holds the old location and RenamedUri the new one.
        /// </summary>
        public StorageRenamedEventArgs(Uri from, Uri to) : base(StorageChangeKind.Renamed, from)
        {
            RenamedUri = to;
        }
    }

    public class StorageSetEventArgs : PropertySetEventArgs<IStorage>
    {
        public StorageSetEventArgs(IStorage prev) : base(prev)
        {
        }
    }
}
