using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

#nullable disable
#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Tells whether a library change concerns its path structure or the contents of its code.
  /// </summary>
  public enum LibraryEventFilter
  {
    [EnumValueName("paths")] Paths,
    [EnumValueName("contents")] Contents
  }

  /// <summary>
  /// Provides a representation of a loosely organized collective path to code source.
  /// Since Rhino Code represents code as a treelike structure, paths may be relativized
  /// to a particular code node within a library.
  /// </summary>
  public interface ILibraryPath : ISerializable, IEquatable<ILibraryPath>
  {
    /// <summary>
    /// Gets the LanguageSpec object associated with the path.
    /// </summary>
    LanguageSpec LanguageSpec { get; }

    /// <summary>
    /// Gets the URI of the path.
    /// </summary>
    System.Uri Uri { get; }

    /// <summary>
    /// Gets a value indicating if the path relativizes to the root.
    /// </summary>
    bool IsRoot { get; }

    /// <summary>
    /// Returns true if the current path is a base path of the provided path.
    /// For example, var path1 = LibraryPath("foo")
    /// and var path2 = LibraryPath("foo/bar");
    /// then path1.IsBaseOf(path2) is true.
    /// </summary>
    bool IsBaseOf(ILibraryPath path);
    /// <summary>
    /// Returns true if the current path is a base path of the provided path.
    /// For example, var path1 = LibraryPath("foo")
    /// and var path2 = LibraryPath("foo/bar");
    /// then path1.IsBaseOf(path2.Uri) is true.
    /// </summary>
    bool IsBaseOf(System.Uri uri);
    /// <summary>
    /// Returns true if the current path is a parent path of the provided path.
    /// For example, var path2 = LibraryPath("foo")
    /// and var path1 = path2.Join("bar");
    /// then path2.IsParentOf(path1) is true.
    /// </summary>
    bool IsParentOf(ILibraryPath path);
    /// <summary>
    /// Returns true if the current path is a parent path of the provided path.
    /// For example, var path2 = LibraryPath("foo")
    /// and var path1 = path2.Join("bar");
    /// then path2.IsParentOf(path1.Uri) is true.
    /// </summary>
    bool IsParentOf(System.Uri uri);

    /// <summary>
    /// Gets the URI of the shortest path from the specified library to this library path or its descendant.
    /// </summary>
    System.Uri ToRelative(ILibrary library);
    /// <summary>
    /// Gets a URI of the specified library path combined with the specified library, and makes that
    /// absolute in terms of the context of the specified library.
    /// </summary>
    System.Uri ToAbsolute(ILibrary library);
  }

  /// <summary>
  /// Represents a traversable node in a loosely organized collection of code files
  /// indexed by a library.  Shelves in libraries might also be generally
  /// referred to as paths, or paragraphs, but the component design uses shelves to be
  /// like a library user searching for a book.
  /// </summary>
  public interface ILibraryShelf : ISerializable, IEquatable<ILibraryShelf>
  {
    /// <summary>
    /// Gets a path object that represents this library shelf.  Note that this may
    /// go recursive to the path, so if the sheld path is a very deep relative path,
    /// then the path object may represent a apparently non-immediate path at root.
    /// </summary>
    ILibraryPath Path { get; }

    /// <summary>
    /// Gets an enumeration of available paths within the library.
    /// </summary>
    IEnumerable<ILibraryPath> GetPaths();
    /// <summary>
    /// Gets an enumeration of available code within the library.
    /// </summary>
    IEnumerable<ICode> GetCodes();
  }

  /// <summary>
  /// Represents a traversable node in a loosely organized collection of code files
  /// indexed by a library.  Shelves in libraries might also be generally
  /// referred to as paths, or paragraphs, but the component design uses shelves to be
  /// like a library user searching for a book.
  /// </summary>
  public interface ILibraryShelf<out TPath, out TCode>
       : ILibraryShelf,
         ISerializable, IEquatable<ILibraryShelf>
    where TPath : class, ILibraryPath where TCode : class, ICode
  {
    /// <summary>
    /// Gets a path object that represents this library shelf.  Note that this may
    /// go recursive to the path, so if the sheld path is a very deep relative path,
    /// then the path object may represent a apparently non-immediate path at root.
    /// </summary>
    new TPath Path { get; }

    /// <summary>
    /// Gets an enumeration of available paths within the library.
    /// </summary>
    new IEnumerable<TPath> GetPaths();
    /// <summary>
    /// Gets an enumeration of available code within the library.
    /// </summary>
    new IEnumerable<TCode> GetCodes();
  }

  /// <summary>
  /// Represents an object that traverses a library with full recursion.
  /// </summary>
  public interface ILibraryVisitor
  {
    /// <summary>
    /// Signals the begin of a library traversal
    /// </summary>
    void Begin();

    /// <summary>
    /// Visits a path in a library.
    /// </summary>
    void Visit(ILibraryPath path);
    /// <summary>
    /// Visits a code item in a library.
    /// </summary>
    void Visit(ICode code);

    /// <summary>
    /// Signals the end of a library traversal
    /// </summary>
    void End();
  }
}
#pragma warning restore CS1591, CS1572, CS1573
#nullable restore
