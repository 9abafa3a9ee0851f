/*
 * Forwards library queries to a wrapped TLibrary and maps the untyped ILibrary members onto typed
 * abstract members that subclasses implement. GetLibrary returns the stored library, and
 * ContainsCode, Events, EventsFilter and Signature all read through it. Explicit interface members
 * that take an ILibraryPath first resolve it to a TPath through TryFindPath, which scans GetPaths,
 * and throw LibraryPathMissingException when nothing matches. The two shorter generic forms fix
 * the shelf type to LibraryShelf, and the shortest also fixes the path type to LibraryPath.
 * Equality and hashing depend only on Base.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code {
  public abstract class LibraryProxy<TCode, TLibrary> :
    LibraryProxy<LibraryPath, TCode, TLibrary>
  where
    TCode : class, ICode
  where
    TLibrary : ILibrary {
    [DataConstructor]
    protected LibraryProxy() : base() {}
    protected LibraryProxy(TLibrary library) : base(library) {}
  }

  public abstract class LibraryProxy<TPath, TCode, TLibrary> :
    LibraryProxy<LibraryShelf<TPath, TCode>, TPath, TCode, TLibrary>
  where
    TPath : class, ILibraryPath
  where
    TCode : class, ICode
  where
    TLibrary : ILibrary {
    [DataConstructor]
    protected LibraryProxy() : base() {}
    protected LibraryProxy(TLibrary library) : base(library) {}
  }

  public abstract class LibraryProxy<TShelf, TPath, TCode, TLibrary> :
    ILibrary<TShelf, TPath, TCode>
  where
    TShelf : ILibraryShelf<TPath, TCode>
  where
    TPath : class, ILibraryPath
  where
    TCode : class, ICode
  where
    TLibrary : ILibrary {
    public event LibraryEventHandler? Changed;

    /// <summary>
    /// Defaults to RhinoCode.Base, so a proxy made by the parameterless data constructor still has
    /// a Base; the other constructors overwrite it.
    /// </summary>
    protected Uri m_base = RhinoCode.Base;
    /// <summary>
    /// Stays null until a constructor that takes a library sets it. GetLibrary dereferences it with
    /// the null-forgiving operator, so any member that calls GetLibrary needs it set or GetLibrary
    /// overridden.
    /// </summary>
    protected TLibrary? m_library;

    [DataConstructor]
    protected LibraryProxy() : base() {}

    /// <summary>
    /// Private, so it is reached only through the constructor that also takes a library; it
    /// normalizes the given URI with ToCollectionUri.
    /// </summary>
    LibraryProxy(Uri baseUri) : base() {
      m_base = baseUri.ToCollectionUri();
    }

    protected LibraryProxy(Uri baseUri, TLibrary library) :
      this(baseUri) {
      m_library = library;
    }

    /// <summary>
    /// Copies Base from the library as is, so proxy.Equals(library) holds because Equals compares
    /// only Base.
    /// </summary>
    protected LibraryProxy(TLibrary library) : this() {
      m_base = library.Base;
      m_library = library;
    }

    public Uri Base => m_base;

    public virtual bool ContainsCode(ICode code) => GetLibrary().ContainsCode(code);

    public virtual bool ContainsCode(Guid id) => GetLibrary().ContainsCode(id);

    public abstract TCode? FindCode(ICode code);
    public abstract TCode? FindCode(Guid id);

    ICode? ILibrary.FindCode(ICode code) => FindCode(code);
    ICode? ILibrary.FindCode(Guid id) => FindCode(id);

    public abstract IEnumerable<TPath> GetPaths();
    public abstract IEnumerable<TPath> GetPaths(TPath path);

    IEnumerable<ILibraryPath> ILibrary.GetPaths() => GetPaths();
    IEnumerable<ILibraryPath> ILibrary.GetPaths(ILibraryPath path) {
      if (TryFindPath(path, out var tpath))
        return GetPaths(tpath);
      throw new LibraryPathMissingException(path);
    }

    public abstract IEnumerable<TCode> GetCodes();
    public abstract IEnumerable<TCode> GetCodes(TPath path);

    IEnumerable<ICode> ILibrary.GetCodes() => GetCodes();
    IEnumerable<TCode> ILibrary<TCode>.GetCodes() => GetCodes();

    IEnumerable<ICode> ILibrary.GetCodes(ILibraryPath path) {
      if (TryFindPath(path, out var tpath))
        return GetCodes(tpath);
      throw new LibraryPathMissingException(path);
    }

    IEnumerable<TCode> ILibrary<TCode>.GetCodes(ILibraryPath path) {
      if (TryFindPath(path, out var tpath))
        return GetCodes(tpath);
      throw new LibraryPathMissingException(path);
    }

    public abstract TShelf Traverse();
    public abstract TShelf Traverse(TPath path);
    public abstract TShelf Traverse(ILibraryFilter filter);
    public abstract TShelf Traverse(TPath path, ILibraryFilter filter);

    ILibraryShelf ILibrary.Traverse() => Traverse();
    ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse() => Traverse();
    ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse() => Traverse();
    /// <summary>
    /// Overloads that take a path go through TraverseGeneric, which skips the path scan when the
    /// argument is already a TPath.
    /// </summary>
    ILibraryShelf ILibrary.Traverse(ILibraryPath path) => TraverseGeneric(path);
    ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse(ILibraryPath path) =>
      TraverseGeneric(path);
    ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse(ILibraryPath path) =>
      TraverseGeneric(path);
    TShelf ILibrary<TShelf, TPath, TCode>.Traverse(ILibraryPath path) => TraverseGeneric(path);

    ILibraryShelf ILibrary.Traverse(ILibraryFilter filter) => Traverse(filter);
    ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse(ILibraryFilter filter) =>
      Traverse(filter);
    ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse(ILibraryFilter filter) =>
      Traverse(filter);
    ILibraryShelf ILibrary.Traverse(ILibraryPath path, ILibraryFilter filter) =>
      TraverseGeneric(path, filter);
    ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse(
      ILibraryPath path,
      ILibraryFilter filter
    ) => TraverseGeneric(path, filter);
    ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse(
      ILibraryPath path,
      ILibraryFilter filter
    ) => TraverseGeneric(path, filter);
    TShelf ILibrary<TShelf, TPath, TCode>.Traverse(ILibraryPath path, ILibraryFilter filter) =>
      TraverseGeneric(path, filter);

    public bool Events {
      get => GetLibrary().Events;
      set {
        var library = GetLibrary();
        library.Events = value;
      }
    }

    public LibraryEventFilter EventsFilter {
      get => GetLibrary().EventsFilter;
      set {
        var library = GetLibrary();
        library.EventsFilter = value;
      }
    }

    protected virtual TLibrary GetLibrary() => m_library!;

    /// <summary>
    /// If the argument is not a TPath, an equal stored path is looked up. For example, a different
    /// ILibraryPath instance that equals a stored TPath resolves to that stored instance, and
    /// traversal uses it.
    /// </summary>
    protected virtual TShelf TraverseGeneric(ILibraryPath path) {
      if (path is TPath tpath)
        return Traverse(tpath);
      if (TryFindPath(path, out tpath))
        return Traverse(tpath);
      throw new LibraryPathMissingException(path);
    }

    protected virtual TShelf TraverseGeneric(ILibraryPath path, ILibraryFilter filter) {
      if (path is TPath tpath)
        return Traverse(tpath, filter);
      if (TryFindPath(path, out tpath))
        return Traverse(tpath, filter);
      throw new LibraryPathMissingException(path);
    }

    /// <summary>
    /// Linear scan of GetPaths that calls each stored path's Equals with the argument and keeps the
    /// first match. With no match, tpath is left null and the result is false.
    /// </summary>
    protected virtual bool TryFindPath(ILibraryPath path, out TPath tpath) {
      tpath = default!;
      var tp = GetPaths().FirstOrDefault(p => p.Equals(path));
      if (tp is not null) {
        tpath = tp;
        return true;
      }
      return false;
    }

    /// <summary>
    /// Raises Changed only while Events is true, and Events reads the wrapped library's flag, so
    /// setting Events on the proxy also switches the library's flag.
    /// </summary>
    protected virtual void OnLibraryChanged() {
      if (Events)
        Changed?.Invoke(this);
    }

    public virtual string Signature => GetLibrary().Signature;
    /// <summary>
    /// Two libraries are equal when their Base URIs are equal, whatever their type or contents.
    /// GetHashCode hashes m_base so it stays consistent with this.
    /// </summary>
    public virtual bool Equals(ILibrary? other) {
      if (other is null)
        return false;
      return Base.Equals(other.Base);
    }

    public override bool Equals(object? obj) {
      if (obj is null)
        return false;
      if (ReferenceEquals(this, obj))
        return true;
      return Equals(obj as ILibrary);
    }

    public override int GetHashCode() => m_base.GetHashCode();

    /// <summary>
    /// Both do nothing here, so proxy state is not read or written unless a subclass overrides
    /// them.
    /// </summary>
    public virtual void Read(IReader reader) {}
    public virtual void Write(IWriter writer) {}
  }
}
