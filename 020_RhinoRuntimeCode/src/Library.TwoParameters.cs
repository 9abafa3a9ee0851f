/*
 * Fixes the shelf type of the three-parameter Library base to ILibraryShelf<TPath, TCode>, so
 * subclasses choose only path and code types.
 */
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code {
  public abstract class Library<TPath, TCode> :
    Library<ILibraryShelf<TPath, TCode>, TPath, TCode>,
    ILibrary<TPath, TCode>
  where
    TPath : class, ILibraryPath
  where
    TCode : class, ICode {
    [Serialization.DataConstructor]
    protected Library() : base() {}

    protected Library(Uri baseUri) : base(baseUri) {}

    protected Library(Uri baseUri, IEnumerable<TCode> collection) :
      base(baseUri, collection) {}
  }
}
