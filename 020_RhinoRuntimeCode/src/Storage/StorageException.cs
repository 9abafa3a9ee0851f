/*
 * Base exception for storage failures, from which the storage exceptions in this namespace derive.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class StorageException : Exception
    {
        public StorageException()
        {}

        public StorageException(string message)
            : base(message)
        {}

        public StorageException(string message, Exception inner)
            : base(message, inner)
        {}
    }
}
