/*
 * Closes the generic fast directory library over LibraryPath and StorageEntry. Its factories
 * supply the path, entry and shelf objects that the base class builds.
 */
using Rhino.Runtime.Code.Languages;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Storage.Local;

public class StorageSiteFastDirectoryLibrary : StorageSiteFastDirectoryLibrary<LibraryShelf<LibraryPath, StorageEntry>, LibraryPath, StorageEntry>
{
    /// <summary>
    /// Uses LanguageSpec.Any as the query spec when the caller gives none.
    /// </summary>
    public StorageSiteFastDirectoryLibrary(Uri directoryUri) : base(directoryUri, LanguageSpec.Any)
    {
    }

    public StorageSiteFastDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec) : base(directoryUri, querySpec)
    {
    }

    protected override LibraryPath CreatePath(Uri uri) => new LibraryPath(uri);
    protected override StorageEntry CreateEntry(Uri path) => new StorageEntry(path);
    protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path,
        IEnumerable<LibraryPath> paths, IEnumerable<StorageEntry> codes)
        => new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
}
