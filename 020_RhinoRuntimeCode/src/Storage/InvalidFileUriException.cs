/*
 * Storage exception whose message says the Uri must use the file scheme.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public class InvalidFileUriException : StorageException
    {
        public InvalidFileUriException(Uri uri) : base($"Uri must be a {Uri.UriSchemeFile}:/// uri ({uri})")
        { }
    }
}
