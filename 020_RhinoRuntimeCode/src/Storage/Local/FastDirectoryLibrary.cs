/*
 * Concrete directory library over plain LibraryPath and StorageEntry values. Its factories build a
 * path, an entry or a shelf straight from their arguments, and both constructors pass through to
 * the generic base, which rejects non-file uris; the one-argument form accepts files of any
 * language.
 */
using System;

using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage.Local
{
    public class FastDirectoryLibrary : FastDirectoryLibrary<LibraryShelf<LibraryPath, StorageEntry>, LibraryPath, StorageEntry>
    {
        public FastDirectoryLibrary(Uri directoryUri)
            : base(directoryUri)
        { }

        public FastDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec)
            : base(directoryUri, querySpec)
        { }

        protected override LibraryPath CreatePath(Uri uri)
        {
            return new LibraryPath(uri);
        }

        protected override StorageEntry CreateEntry(Uri path)
        {
            return new StorageEntry(path);
        }

        protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path, System.Collections.Generic.IEnumerable<LibraryPath> paths, System.Collections.Generic.IEnumerable<StorageEntry> codes)
        {
            return new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
        }
    }
}
