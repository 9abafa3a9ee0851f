/*
 * Fixes the path type of the generic fast library to ILibraryPath and supplies its two factories:
 * each Uri becomes a LibraryPath, and a path together with its child paths and codes becomes a
 * LibraryShelf.
 */
using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Fast library, characterized by using ILibraryPath objects to store paths.
  /// </summary>
  /// <typeparam name="TCode"></typeparam>
  public abstract class FastLibrary<TCode> : FastLibrary<ILibraryPath, TCode>
    where TCode : class, ICode
  {
    /// <summary>
    /// Marked as the data constructor so the serializer can build an instance before reading its
    /// state.
    /// </summary>
    [DataConstructor]
    protected FastLibrary()
    {
    }

    protected FastLibrary(Uri baseUri)
      : base(baseUri)
    {

    }

    protected FastLibrary(Uri baseUri, IEnumerable<TCode> collection)
      : base(baseUri, collection)
    {
    }

    protected override ILibraryPath CreatePath(Uri uri)
    {
      return new LibraryPath(uri);
    }

    protected override ILibraryShelf<ILibraryPath, TCode> CreateShelf(
      ILibraryPath path,
      IEnumerable<ILibraryPath> paths,
      IEnumerable<TCode> codes)
    {
      return new LibraryShelf<ILibraryPath, TCode>(path, paths, codes);
    }

  }
}
