/*
 * Storage exception whose message says the Uri must be a local directory using the file scheme.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class InvalidDirectoryUriException : StorageException
    {
        public InvalidDirectoryUriException(Uri uri) : base($"Uri must be a local directory with {Uri.UriSchemeFile}:// scheme ({uri})")
        { }
    }
}
