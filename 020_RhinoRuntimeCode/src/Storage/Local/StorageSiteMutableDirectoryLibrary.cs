/*
 * Adds changing operations to a directory library: adding, moving and removing codes go through
 * Create, Move and Remove helpers, each given the timeout stored at construction. The non-generic
 * class fixes the shelf, path and entry types to LibraryShelf, LibraryPath and StorageEntry, each
 * built from the given URI, and uses the Any language spec when none is given.
 */
using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
  public class StorageSiteMutableDirectoryLibrary
    : StorageSiteMutableDirectoryLibrary<LibraryShelf<LibraryPath, StorageEntry>, LibraryPath, StorageEntry>
  {
    public StorageSiteMutableDirectoryLibrary(Uri directoryUri)
      : base(directoryUri, LanguageSpec.Any) { }

    public StorageSiteMutableDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec)
      : base(directoryUri, querySpec) { }

    protected override LibraryPath CreatePath(Uri uri)
    {
      return new LibraryPath(uri);
    }

    protected override StorageEntry CreateEntry(Uri path)
    {
      return new StorageEntry(path);
    }

    protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path, IEnumerable<LibraryPath> paths, IEnumerable<StorageEntry> codes)
    {
      return new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
    }
  }

  public abstract class StorageSiteMutableDirectoryLibrary<TShelf, TPath, TCode>
    : StorageSiteDirectoryLibrary<TShelf, TPath, TCode>, IStorageSiteMutableLibrary
    where TShelf : LibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : Template
  {
    /// <summary>
    /// Passed unchanged to every Create, Move and Remove call; it defaults to 3 and stays at zero
    /// when the data constructor is used.
    /// </summary>
    readonly int _timeout;

    [DataConstructor]
    protected StorageSiteMutableDirectoryLibrary() { }

    public StorageSiteMutableDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec, int timeout = 3)
      : base(directoryUri, querySpec)
    {
      _timeout = timeout;
    }

    public virtual bool Add(ICode code)
    {
      return this.Create(code, _timeout);
    }

    /// <summary>
    /// Every code is tried even after a failure; the result is true only if all succeed, so an
    /// empty sequence gives true and results true, false, true give false.
    /// </summary>
    public virtual bool Add(IEnumerable<ICode> codes)
    {
      bool success = true;
      foreach (var code in codes)
        success &= this.Create(code, _timeout);
      return success;
    }

    public virtual bool Move(Uri uri, Uri newUri)
    {
      return this.Move(uri, newUri, _timeout);
    }

    public virtual bool Remove(Uri uri)
    {
      return this.Remove(uri, _timeout);
    }
  }
}
