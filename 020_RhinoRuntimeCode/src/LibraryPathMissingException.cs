using System;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Thrown when the location of an <see cref="ILibraryPath"/> does not exist.
    /// </summary>
    public class LibraryPathMissingException : LibraryException
    {
        /// <summary>
        /// The message quotes path.Uri, so a null path fails here before the base constructor runs.
        /// </summary>
        public LibraryPathMissingException(ILibraryPath path) : base($"Path at \"{path.Uri}\" does not exist")
        {

        }
    }
}
