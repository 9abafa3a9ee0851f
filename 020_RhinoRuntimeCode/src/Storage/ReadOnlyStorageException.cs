/*
 * Storage exception type for read-only storage. It can be built with no message, with a message,
 * or with a message and an inner exception.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class ReadOnlyStorageException : StorageException
    {
        public ReadOnlyStorageException()
        {}

        public ReadOnlyStorageException(string message)
            : base(message)
        {}

        public ReadOnlyStorageException(string message, Exception inner)
            : base(message, inner)
        {}
    }
}
