/*
 * Raised when no storage can be determined for a code, a project or a Uri. Each constructor puts
 * the string form of the item into the message.
 */
using System;

using Rhino.Runtime.Code.Projects;

namespace Rhino.Runtime.Code.Storage
{
    public class StorageMissingException : StorageException
    {
        public StorageMissingException(ICode code)
            : base($"Can not determine storage for {code}")
        { }

        public StorageMissingException(IProject project)
            : base($"Can not determine storage for {project}")
        { }

        public StorageMissingException(Uri uri)
            : base($"Can not determine storage for {uri}")
        { }
    }
}
