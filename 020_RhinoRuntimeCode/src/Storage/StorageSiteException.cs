/*
 * Storage exception that also carries the Uri it concerns as TargetUri. TargetUri stays null when
 * the parameterless constructor is used.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class StorageSiteException : StorageException
    {
        public Uri TargetUri { get; }

        public StorageSiteException()
        { }

        public StorageSiteException(string message, Uri uri)
            : base(message)
        {
            TargetUri = uri;
        }

        public StorageSiteException(string message, Uri uri, Exception inner)
            : base(message, inner)
        {
            TargetUri = uri;
        }
    }
}
