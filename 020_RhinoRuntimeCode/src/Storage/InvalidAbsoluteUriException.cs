/*
 * Storage exception whose message says the given Uri must be absolute.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class InvalidAbsoluteUriException : StorageException
    {
        public InvalidAbsoluteUriException(Uri uri) : base($"Uri must be absolute ({uri})")
        { }
    }
}
