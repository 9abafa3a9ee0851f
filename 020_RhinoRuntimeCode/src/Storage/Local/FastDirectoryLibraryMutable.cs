/*
 * Concrete mutable directory library over LibraryPath and StorageEntry, with ILibraryFilter as its
 * filter type. Both constructors pass the default TIMEOUT_SECS value, so Move and Remove always
 * use that timeout, and the one-argument form also accepts files of any language. The factory
 * overrides build path, entry and shelf objects straight from their arguments.
 */
using System;

using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage.Local
{
    public class FastDirectoryLibraryMutable : FastDirectoryLibraryMutable<LibraryShelf<LibraryPath, StorageEntry>, ILibraryFilter, LibraryPath, StorageEntry>
    {
        public FastDirectoryLibraryMutable(Uri directoryUri)
            : base(directoryUri, LanguageSpec.Any, TIMEOUT_SECS)
        { }

        public FastDirectoryLibraryMutable(Uri directoryUri, LanguageSpec querySpec)
            : base(directoryUri, querySpec, TIMEOUT_SECS)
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
