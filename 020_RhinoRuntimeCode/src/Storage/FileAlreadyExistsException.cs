/*
 * Storage exception whose message names the path where a file already exists.
 */
namespace Rhino.Runtime.Code.Storage
{
    public class FileAlreadyExistsException : StorageException
    {
        public FileAlreadyExistsException(string path)
            : base($"File already exists at {path}")
        { }
    }
}
