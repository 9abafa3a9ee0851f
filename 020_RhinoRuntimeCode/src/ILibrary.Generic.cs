using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Text;


namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Represents a library object in Rhino.  A library object is generally a set of
  /// source code text objects that may be compiled into one or more applications.
  /// </summary>
  public interface ILibrary<TCode>
    : ILibrary
    , Serialization.ISerializable, IEquatable<ILibrary>
    where TCode : class, ICode
  {
    /// <summary>
    /// Gets all of the source code elements available in the library.
    /// Depending on the storage mechanism of the library the result of
    /// this method may not be deterministic.
    /// </summary>
    new IEnumerable<TCode> GetCodes();

    /// <summary>
    /// Gets all of the source code elements contained at the path id or the
    /// remainder of the unknown path.  If the id is unavailable the root
    /// is used s the query base path.
    /// </summary>
    new IEnumerable<TCode> GetCodes(ILibraryPath path);

    /// <summary>
    /// Provides an immediate root shelf from the library, with an identifier
    /// separator for the library root.
    /// </summary>
    new ILibraryShelf<ILibraryPath, TCode> Traverse();
    /// <summary>
    /// Provides an immediate root shelf from the library, filtered by the provided
    /// filter members.
    /// </summary>
    new ILibraryShelf<ILibraryPath, TCode> Traverse(ILibraryFilter filter);
    /// <summary>
    /// Provides an immediate root shelf that contains only the specified path
    /// element.  If path is not available, the root shelf is returned.
    /// </summary>
    new ILibraryShelf<ILibraryPath, TCode> Traverse(ILibraryPath path);
    /// <summary>
    /// Provides an immediate root shelf that contains only the specified path
    /// element filtered by the provide filter members.  If path is not available,
    /// the root shelf is returned, filtered by the provided filter members
    /// as well.
    /// </summary>
    new ILibraryShelf<ILibraryPath, TCode> Traverse(ILibraryPath path, ILibraryFilter filter);

    /// <summary>
    /// Gets code object from the library by requesting it by its unique identifier.
    /// Identifiers are opaque so their decoding is defined by the library itself.
    /// If the identifier is not available in the library, null is returned.
    /// </summary>
    new TCode FindCode(ICode code);
    /// <summary>
    /// Gets code object from the library by requesting it by its unique identifier.
    /// Identifiers are opaque so their decoding is defined by the library itself.
    /// If the identifier is not available in the library, null is returned.
    /// </summary>
    new TCode FindCode(Guid id);
  }

  /// <summary>
  /// Represents a specific library object type.  In some cases a library type
  /// returns a specific shelf type that is required for traversal, and also
  /// a specific path type that is used for update and manipulation.
  /// </summary>
  public interface ILibrary<TPath, TCode> : ILibrary<TCode>,
    ILibrary, Serialization.ISerializable, IEquatable<ILibrary>
    where TPath : class, ILibraryPath where TCode : class, ICode
  {
    /// <summary>
    /// Gets all of the available interior paths at the root of the library.
    /// </summary>
    IEnumerable<TPath> GetPaths();

    /// <summary>
    /// Gets all of the available interior paths at the provided path or
    /// remainder of the unknown path.  If the id is unavailable the root
    /// is used s the query base path.
    /// </summary>
    IEnumerable<TPath> GetPaths(TPath path);

    /// <summary>
    /// Gets all of the source code elements contained at the path id or the
    /// remainder of the unknown path.  If the id is unavailable the root
    /// is used s the query base path.
    /// </summary>
    new IEnumerable<TCode> GetCodes(TPath path);

    /// <summary>
    /// Redeclared with new so callers holding this interface get a shelf typed by TPath; the
    /// summary on the matching overload in ILibrary&lt;TCode&gt; still describes the root-shelf
    /// behaviour.
    /// </summary>
    new ILibraryShelf<TPath, TCode> Traverse();
    /// <summary>
    /// Gets a traversable object that may be used to recursively inspect the library
    /// contents, filtered by the provided filter set.
    /// </summary>
    new ILibraryShelf<TPath, TCode> Traverse(ILibraryFilter filter);
    /// <summary>
    /// Gets a traversable object that may be used to recursively inspect the library
    /// contents, filtered by the provided path.
    /// </summary>
    new ILibraryShelf<TPath, TCode> Traverse(ILibraryPath path);
    /// <summary>
    /// Gets a traversable object that may be used to recursively inspect the library
    /// contents, filtered by the provided filter set and limited to contents under
    /// the provided path.
    /// </summary>
    new ILibraryShelf<TPath, TCode> Traverse(ILibraryPath path, ILibraryFilter filter);
  }

  /// <summary>
  /// Adds a concrete shelf type on top of the path and code types, so a library can return its own
  /// shelf class from every Traverse overload without casts.
  /// </summary>
  public interface ILibrary<TShelf, TPath, TCode>
    : ILibrary<TPath, TCode>, ILibrary<TCode>, ILibrary,
    Serialization.ISerializable, IEquatable<ILibrary>
    where TShelf : ILibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath where TCode : class, ICode
  {
    /// <summary>
    /// Each overload hides the ILibraryShelf&lt;TPath, TCode&gt; version above; an implementation
    /// must return the same shelf through every interface view.
    /// </summary>
    new TShelf Traverse();
    /// <summary>
    /// Filtered root shelf, typed as TShelf.
    /// </summary>
    new TShelf Traverse(ILibraryFilter filter);
    new TShelf Traverse(ILibraryPath path);
    /// <summary>
    /// Path-limited and filtered shelf; as with the other overloads, an unavailable path falls back
    /// to the root.
    /// </summary>
    new TShelf Traverse(ILibraryPath path, ILibraryFilter filter);
  }
}
