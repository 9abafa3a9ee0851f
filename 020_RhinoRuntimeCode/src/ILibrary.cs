/*
 * Declares a library of code rooted at a base Uri. It can be browsed by child paths, by the codes
 * under a path, or by traversal into a shelf, optionally narrowed by a filter, and it can look up
 * codes by instance or Guid. It pairs a Changed event with an Events flag and an EventsFilter
 * setting. IFastLibrary adds asynchronous, cancellable expansion of paths, reduction and visitor
 * walks.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
  public interface ILibrary : ISerializable, IEquatable<ILibrary>
  {
    #region Properties
    Uri Base { get; }
    #endregion

    #region Methods
    IEnumerable<ILibraryPath> GetPaths();

    IEnumerable<ILibraryPath> GetPaths(ILibraryPath path);

    IEnumerable<ICode> GetCodes();

    IEnumerable<ICode> GetCodes(ILibraryPath path);

    ILibraryShelf Traverse();

    ILibraryShelf Traverse(ILibraryFilter filter);

    ILibraryShelf Traverse(ILibraryPath path);

    ILibraryShelf Traverse(ILibraryPath path, ILibraryFilter filter);

    bool ContainsCode(ICode code);
    bool ContainsCode(Guid id);

    ICode FindCode(ICode code);
    ICode FindCode(Guid id);
    #endregion

    #region Events
    bool Events { get; set; }

    LibraryEventFilter EventsFilter { get; set; }

    event LibraryEventHandler Changed;
    #endregion

    #region Signatures
    string Signature { get; }
    #endregion
  }

  public interface IFastLibrary : ILibrary
  {
    #region Methods
    Task Expand(ILibraryPath path, CancellationToken token);
    Task Expand(ILibraryPath path, ILibraryFilter filter, CancellationToken token);

    Task Reduce(ILibraryPath path);

    Task Visit(ILibraryVisitor visitor, CancellationToken token);
    #endregion
  }

  /// <summary>
  /// Both type parameters must be reference types implementing the path and code interfaces, so
  /// these typed overloads sit beside the untyped ones inherited from IFastLibrary.
  /// </summary>
  public interface IFastLibrary<TPath, TCode> : IFastLibrary, ILibrary<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
  {
    #region Methods
    Task Expand(TPath path, CancellationToken token);
    Task Expand(TPath path, ILibraryFilter filter, CancellationToken token);

    Task Reduce(TPath path);
    #endregion
  }
}
