/*
 * Gives the mutable fast directory library concrete types: shelves, paths and entries are
 * LibraryShelf, LibraryPath and StorageEntry, and filters are ILibraryFilter. Both constructors
 * pass a timeout of 3 to the base, and the one without a spec queries with Any.
 */
using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
  public class StorageSiteMutableFastDirectoryLibrary
    : StorageSiteMutableFastDirectoryLibrary<LibraryShelf<LibraryPath, StorageEntry>, ILibraryFilter, LibraryPath, StorageEntry>
  {
    public StorageSiteMutableFastDirectoryLibrary(Uri directoryUri)
      : base(directoryUri, LanguageSpec.Any, 3) { }

    public StorageSiteMutableFastDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec)
      : base(directoryUri, querySpec, 3) { }

    protected override LibraryPath CreatePath(Uri uri)
    {
      return new LibraryPath(uri);
    }

    protected override StorageEntry CreateEntry(Uri path)
    {
      return new StorageEntry(path);
    }

    /// <summary>
    /// The shelf is built from the path together with its child paths and codes exactly as they are
    /// passed in.
    /// </summary>
    protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path, IEnumerable<LibraryPath> paths, IEnumerable<StorageEntry> codes)
    {
      return new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
    }
  }
}
