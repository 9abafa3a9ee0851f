using System;
using System.IO;

namespace Rhino.Runtime.Code.Storage.Local
{
    /// <summary>
    /// Useful file-related extension methods.
    /// </summary>
    public static class FileExtensions
    {
        /// <summary>
        /// Ensure the directory specified by Uri exists.
        /// </summary>
        /// <param name="uri">Uri of directory.</param>
        /// <returns>Resolved local path from Uri.</returns>
        public static string EnsureDirectory(this Uri uri)
        {
            // A Uri without a local path, such as a relative one, makes LocalPath throw.
            return EnsureDirectory(uri.LocalPath);
        }

        /// <summary>
        /// Ensure the directory specified by path exists.
        /// </summary>
        /// <param name="path">Path to directory.</param>
        /// <returns>Original path.</returns>
        public static string EnsureDirectory(this string path)
        {
            // CreateDirectory also creates missing parents and does nothing if the directory
            // exists; the Exists check only skips the call.
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);

            return path;
        }
    }
}
