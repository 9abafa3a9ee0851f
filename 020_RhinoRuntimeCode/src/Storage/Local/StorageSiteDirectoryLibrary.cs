/*
 * Closes the generic directory library over plain LibraryPath and StorageEntry types. Its three
 * factory methods supply the paths, entries and shelves that the base class creates while scanning
 * and shelving files.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Storage.Local;

public class StorageSiteDirectoryLibrary : StorageSiteDirectoryLibrary<LibraryShelf<LibraryPath, StorageEntry>, LibraryPath, StorageEntry>
{
    /// <summary>
    /// Calls the base constructor that takes a spec, passing Any, so this constructor also scans
    /// the directory right away.
    /// </summary>
    public StorageSiteDirectoryLibrary(Uri directoryUri) : base(directoryUri, LanguageSpec.Any)
    {
    }

    public StorageSiteDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec) : base(directoryUri, querySpec)
    {
    }

    protected override LibraryPath CreatePath(Uri uri) => new LibraryPath(uri);
    protected override StorageEntry CreateEntry(Uri path) => new StorageEntry(path);
    protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path,
        IEnumerable<LibraryPath> paths, IEnumerable<StorageEntry> codes)
        => new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
}
