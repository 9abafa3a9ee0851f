using System;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Derives from StorageException, with an optional inner cause.
    /// </summary>
    public class StorageStateException : StorageException
    {
        public StorageStateException()
        { }

        public StorageStateException(string message)
            : base(message)
        { }

        public StorageStateException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
