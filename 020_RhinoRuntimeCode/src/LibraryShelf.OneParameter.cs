/*
 * Shelf whose paths are typed as plain ILibraryPath; its constructor passes path, paths and codes
 * unchanged to the base.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code {
  public class LibraryShelf<TCode> : LibraryShelf<ILibraryPath, TCode> where TCode : class, ICode {
    public LibraryShelf(
      ILibraryPath path,
      IEnumerable<ILibraryPath> paths,
      IEnumerable<TCode> codes
    ) : base(path, paths, codes) {}
  }
}
