using System;
using System.IO;
using Rhino.Runtime.Code.Storage.Local;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Provides extension methods for <see cref="IStorageSiteLibraryMutable"/>
    /// and related objects.
    /// </summary>
    /// <seealso cref="IStorageSite"/>
    /// <seealso cref="IStorageSiteLibrary"/>
    /// <seealso cref="IStorageSiteLibraryMutable"/>
    internal static class StorageSiteExtensions
    {
        /// <summary>
        /// Gets the <see cref="FileAttributes"/> for a specified <see cref="Uri"/>
        /// in the mutable <see cref="IStorageSiteLibrary"/>.
        /// </summary>
        /// <param name="storedLib">
        /// The <see cref="IStorageSiteLibraryMutable"/> for which to get the attributes from.
        /// </param>
        /// <param name="uri">
        /// The <see cref="Uri"/> for which to get the attributes.
        /// </param>
        /// <returns>
        /// Returns the <see cref="FileAttributes"/> for the specified <paramref name="uri"/>.
        /// </returns>
        /// <remarks>
        /// If the <see cref="FileAttributes"/> could not be obtained, it will return
        /// the <see cref="FileAttributes.Offline"/> value.
        /// </remarks>
        public static FileAttributes GetAttributes(this IStorageSiteLibraryMutable storedLib, Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            // Relative URIs are resolved against the library Base first. Anything TryGetFileInfo
            // cannot find, or that fails to resolve, gives Offline instead of an exception.
            if (StorageExtensions.TryGetFileInfo(storedLib.GetAbsoluteUri(uri), out var info))
                return info.Attributes;
            return FileAttributes.Offline;
        }
        
        /// <summary>
        /// Checks if the specified <see cref="Uri"/> exists in a mutable <see cref="IStorageSiteLibrary"/>.
        /// </summary>
        /// <param name="storedLib">
        /// The <see cref="IStorageSiteLibraryMutable"/> for which to check if the <see cref="Uri"/> exists in.
        /// </param>
        /// <param name="uri">
        /// The <see cref="Uri"/> to check if it exists.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the specified <paramref name="uri"/> exists in the stored library;
        /// otherwise <c>false</c>.
        /// </returns>
        public static bool Exists(this IStorageSiteLibraryMutable storedLib, Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            uri = storedLib.GetAbsoluteUri(uri);
            // IsAbsoluteUri must come first because IsFile throws for relative URIs. A URI that
            // stays relative, or is not a file URI, gives false.
            return uri.IsAbsoluteUri && uri.IsFile && uri.Exists();
        }

        /// <summary>
        /// Gets the <see cref="IStorage"/> at the provided <paramref name="uri"/> in a mutable
        /// <see cref="IStorageSiteLibrary"/>.
        /// </summary>
        /// <param name="storedLib">
        /// The <see cref="IStorageSiteLibraryMutable"/> for which to get the <see cref="IStorage"/> from.
        /// </param>
        /// <param name="uri">
        /// The <see cref="Uri"/> for which to get the <see cref="IStorage"/> for.
        /// </param>
        /// <returns>
        /// Returns the retrieved <see cref="IStorage"/> located at <paramref name="uri"/>.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static IStorage Load(this IStorageSiteLibraryMutable storedLib, Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            uri = storedLib.GetAbsoluteUri(uri);
            // No read-only check here, so read-only libraries can load, and existence is not
            // checked before the FileStorage is built.
            EnsureFileUri(uri);
            return new FileStorage(uri);
        }

        /// <summary>
        /// Attempts to make a directory for the specified <see cref="Uri"/> in the mutable
        /// <see cref="IStorageSiteLibrary"/>.
        /// </summary>
        /// <param name="storedLib">
        /// The <see cref="IStorageSiteLibraryMutable"/> for which to make the directory for.
        /// </param>
        /// <param name="uri">
        /// The <see cref="Uri"/> at which the directory is to be created at.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the directory is successfully created at the specified <paramref name="uri"/>;
        /// otherwise <c>false</c>.
        /// </returns>
        /// <remarks>
        /// Method throws an <see cref="ArgumentNullException"/> exception if <paramref name="uri"/> is <c>null</c>.
        /// </remarks>
        public static bool Make(this IStorageSiteLibraryMutable storedLib, Uri uri)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            
            // The read-only check comes before any URI handling, so a read-only library fails with
            // ReadOnlyStorageException even for an invalid uri.
            EnsureMutable(storedLib);
            uri = storedLib.GetAbsoluteUri(uri);
            EnsureFileUri(uri);
            
            var path = uri.ToNormPath();
            // An existing directory still gives true, while a file at the path makes
            // EnsureDirectory throw IOException.
            path.EnsureDirectory();
            return Directory.Exists(path);
        }

        /// <summary>
        /// Moves a file or a directory at <paramref name="uri"/> to a new location specified in <paramref name="newUri"/>.
        /// </summary>
        /// <param name="storedLib">
        /// The <see cref="IStorageSiteLibraryMutable"/> for which to move the file or directory in.
        /// </param>
        /// <param name="uri">
        /// The current <see cref="Uri"/> location of the file or directory.
        /// </param>
        /// <param name="newUri">
        /// The new <see cref="Uri"/> location of the file or directory.
        /// </param>
        /// <param name="timeoutSeconds">
        /// The number of seconds to wait for the moved file or directory to appear at the new location.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the file or directory is successfully moved to a new location;
        /// otherwise <c>false</c>.
        /// </returns>
        public static bool Move(this IStorageSiteLibraryMutable storedLib, Uri uri, Uri newUri, int timeoutSeconds)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));
            if (newUri == null)
                throw new ArgumentNullException(nameof(newUri));

            EnsureMutable(storedLib);
            uri = storedLib.GetAbsoluteUri(uri);
            newUri = storedLib.GetAbsoluteUri(newUri);
            EnsureFileUri(uri);
            EnsureFileUri(newUri);

            var path = uri.ToNormPath();
            var newPath = newUri.ToNormPath();

            // The directory is tested first. Directory.Move and File.Move throw if something
            // already exists at newPath.
            if (Directory.Exists(path))
            {
                Directory.Move(path, newPath);
            }
            else if (File.Exists(path))
            {
                File.Move(path, newPath);
            }
            else
            {
                return false;
            }
            // timeoutSeconds of 0 still checks once. A missing source returns false above without
            // waiting.
            return newPath.WaitPathExists(TimeSpan.FromSeconds(timeoutSeconds));
        }

        /// <summary>
        /// Removes a file or a directory at <paramref name="uri"/> from the mutable <see cref="IStorageSiteLibrary"/>.
        /// </summary>
        /// <param name="storedLib">
        /// The <see cref="IStorageSiteLibraryMutable"/> for which to remove the file or directory in.
        /// </param>
        /// <param name="uri">
        /// The current <see cref="Uri"/> location of the file or directory to remove.
        /// </param>
        /// <param name="timeoutSeconds">
        /// The number of seconds to wait for the removed file or directory to disappear.
        /// </param>
        /// <returns>
        /// Returns <c>true</c> if the file or directory is successfully removed from the 
        /// location specified by the <paramref name="uri"/> parameter; otherwise <c>false</c>.
        /// </returns>
        public static bool Remove(this IStorageSiteLibraryMutable storedLib, Uri uri, int timeoutSeconds)
        {
            if (uri == null)
                throw new ArgumentNullException(nameof(uri));

            EnsureMutable(storedLib);
            uri = storedLib.GetAbsoluteUri(uri);
            EnsureFileUri(uri);

            var path = uri.ToNormPath();
            // A missing path gives false, unlike StorageExtensions.Delete, which ignores it.
            if (!path.Exists())
                return false;
            // Delete refuses a root directory with StorageException and removes folders
            // recursively.
            path.Delete();
            return path.WaitPathNotExists(TimeSpan.FromSeconds(timeoutSeconds));
        }

        private static void EnsureMutable(
            IStorageSiteLibraryMutable storedLib)
        {
            if (storedLib == null)
                throw new ArgumentNullException(nameof(storedLib));
            // Base appears in the message so the read-only library can be identified.
            if (storedLib.IsReadOnly)
                throw new ReadOnlyStorageException($"Library is read-only ({storedLib.Base})");
        }

        private static void EnsureFileUri(Uri uri)
        {
            // The absolute check comes first because IsFile throws for a relative URI.
            if (!uri.IsAbsoluteUri)
                throw new InvalidAbsoluteUriException(uri);
            if (!uri.IsFile)
                throw new InvalidFileUriException(uri);
        }

        private static Uri GetAbsoluteUri(this ILibrary library, Uri uri)
        {
            if (!uri.IsAbsoluteUri)
            {
                var libraryBase = library?.Base;
                if (libraryBase != null && libraryBase.IsAbsoluteUri)
                    return new Uri(libraryBase, uri);
            }
            return uri;
        }
    }
}
