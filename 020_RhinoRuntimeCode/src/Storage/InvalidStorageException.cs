/*
 * Storage exception type for invalid storage. It can be built with no message, with a message, or
 * with a message and an inner exception.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class InvalidStorageException : StorageException
    {
        public InvalidStorageException()
        { }

        public InvalidStorageException(string message)
            : base(message)
        { }

        public InvalidStorageException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
