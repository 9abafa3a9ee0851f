/*
 * Wraps a library obtained from a storage site and adds write operations that go through that
 * site. StoredLibrary forwards every ILibrary query and setting to the wrapped library and
 * re-raises its change notifications as its own Changed event, gated by Events. Protected helpers
 * store, move and delete entries only when their URIs lie under the wrapped library's Base. The
 * mutable subclasses expose those operations publicly as the mutable-library interface without
 * adding behavior.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Collections;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  public abstract class StoredLibrary : IStorageSiteLibrary
  {
    /// <summary>
    /// The site that produced m_library and receives every write; it is set once in the
    /// constructor.
    /// </summary>
    protected readonly IStorageSite m_site;
    /// <summary>
    /// The library this object delegates to; it is set once and never replaced.
    /// </summary>
    protected readonly ILibrary m_library;

    protected StoredLibrary(Uri baseUri) : this(baseUri, LanguageSpec.Any)
    { }

    /// <summary>
    /// Uses the first registered storage site that handles the URI, and throws StorageSiteException
    /// when there is none.
    /// </summary>
    protected StoredLibrary(Uri baseUri, LanguageSpec languageSpec)
    {
      var site = RhinoCode.StorageSites.OfUri(baseUri).FirstOrDefault();
      if (site != null)
      {
        m_site = site;
        // QuerySite is virtual and runs here, before any derived constructor body, so overrides
        // must not rely on fields that subclasses set.
        m_library = QuerySite(site, baseUri, languageSpec);
        // Routes every change in the wrapped library through OnLibraryChanged, which decides
        // whether to re-raise it.
        m_library.Changed += l => OnLibraryChanged();
      }
      else
        throw new StorageSiteException($"Error querying library from {baseUri}", baseUri);
    }

    protected StoredLibrary(IStorageSite site, Uri baseUri) : this(site, baseUri, LanguageSpec.Any)
    { }
    
    /// <summary>
    /// Uses the given site as is, without the URI-based lookup of the other overload.
    /// </summary>
    protected StoredLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec)
    {
      m_site = site;
      m_library = QuerySite(site, baseUri, languageSpec);
      m_library.Changed += l => OnLibraryChanged();
    }

    #region ILibrary interface

    public Uri Base => m_library.Base;

    public LanguageSpec LanguageSpec
    {
      get => m_library.LanguageSpec;
      set
      {
        m_library.LanguageSpec = value;
      }
    }

    public virtual IEnumerable<ILibraryPath> Paths => m_library.Paths;
    public virtual IEnumerable<ICode> Codes => m_library.Codes;
    public virtual IEnumerable<ICode> this[ILibraryPath path] => m_library[path];

    public virtual ILibraryShelf Traverse() => m_library.Traverse();
    public virtual ILibraryShelf Traverse(ILibraryPath path) => m_library.Traverse(path);

    public virtual bool ContainsCode(ICode code) => m_library.ContainsCode(code);
    public virtual bool ContainsCode(Guid id) => m_library.ContainsCode(id);
    public virtual ICode FindCode(ICode code) => m_library.FindCode(code);
    public virtual ICode FindCode(Guid id) => m_library.FindCode(id);

    public bool Events
    {
      get => m_library.Events;
      set => m_library.Events = value;
    }

    public LibraryEventFilter EventsFilter
    {
      get => m_library.EventsFilter;
      set => m_library.EventsFilter = value;
    }

    public event LibraryEventHandler Changed;

    public virtual string Signature => m_library.Signature;

    /// <summary>
    /// Equality and the hash code come from the wrapped library, which compares other against
    /// itself rather than against this wrapper.
    /// </summary>
    public bool Equals(ILibrary other) => m_library.Equals(other);
    public override bool Equals(object obj) => Equals(obj as ILibrary);
    public override int GetHashCode() => m_library.GetHashCode();

    #endregion

    #region IStorageSiteLibrary

    protected bool IsSiteReadOnly => m_site.IsReadOnly;

    #endregion

    #region IStorageSiteMutableLibrary

    /// <summary>
    /// Writes code.Text as character data to the site's storage for code.Uri. Returns false when
    /// the URI lies outside Base or the site offers no storage for it, and throws LibraryException
    /// when the URI is null.
    /// </summary>
    protected bool AddCode(ICode code)
    {
      if (code.Uri == null)
        throw new LibraryException("Code does not have valid url");
      if (m_library.Base.IsBaseOf(code.Uri))
      {
        var storage = m_site.Store(code.Uri);
        if (storage != null)
        {
          storage.Store(new StorageCharData(code.Text));
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Stops at the first code that fails and returns false; codes stored before it stay stored.
    /// </summary>
    protected bool AddCodes(IEnumerable<ICode> codes)
    {
      foreach (var code in codes)
        if (!AddCode(code))
          return false;
      return true;
    }

    /// <summary>
    /// Both URIs must lie under Base; short-circuiting means the site is asked to move only then,
    /// and its result is returned.
    /// </summary>
    protected bool MoveEntry(Uri uri, Uri newUri)
    {
      return
        m_library.Base.IsBaseOf(uri)
        && m_library.Base.IsBaseOf(newUri)
        && m_site.Move(uri, newUri);
    }

    /// <summary>
    /// Deletes through the site only when the URI lies under Base.
    /// </summary>
    protected bool RemoveEntry(Uri uri)
    {
      return
        m_library.Base.IsBaseOf(uri)
        && m_site.Delete(uri);
    }

    #endregion

    /// <summary>
    /// Chooses how the site builds the wrapped library; the fast variant overrides it.
    /// </summary>
    protected virtual ILibrary QuerySite(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) =>
      site.Query(baseUri, languageSpec);

    /// <summary>
    /// Raises Changed only while the wrapped library's Events flag is on, so turning events off
    /// silences both.
    /// </summary>
    protected virtual void OnLibraryChanged()
    {
      if (Events)
        Changed?.Invoke(this);
    }

    #region ISerializable implementation
    /// <summary>
    /// Serialization is delegated entirely to the wrapped library.
    /// </summary>
    public virtual void Read(IReader reader) => m_library?.Read(reader);

    public virtual void Write(IWriter writer) => m_library?.Write(writer);
    #endregion
  }

  /// <summary>
  /// Fast variant that publishes the protected write helpers of StoredLibrary as the
  /// mutable-library interface, one to one.
  /// </summary>
  public abstract class StoredMutableFastLibrary : StoredFastLibrary, IStorageSiteMutableLibrary
  {
    protected StoredMutableFastLibrary(Uri baseUri) : base(baseUri)
    { }
    protected StoredMutableFastLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
    { }
    protected StoredMutableFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    { }
    protected StoredMutableFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec)
    { }

    #region IStorageSiteMutableLibrary interface

    /// <summary>
    /// Read-only state belongs to the site, not to the library.
    /// </summary>
    public bool IsReadOnly => IsSiteReadOnly;
    public bool Add(ICode code) => AddCode(code);
    public bool Add(IEnumerable<ICode> codes) => AddCodes(codes);
    public bool Move(Uri uri, Uri newUri) => MoveEntry(uri, newUri);
    public bool Remove(Uri uri) => RemoveEntry(uri);
    #endregion
  }
  /// <summary>
  /// Non-fast counterpart with the same one-to-one mapping onto the StoredLibrary helpers.
  /// </summary>
  public abstract class StoredMutableLibrary : StoredLibrary, IStorageSiteMutableLibrary
  {
    protected StoredMutableLibrary(Uri baseUri) : base(baseUri)
    { }
    protected StoredMutableLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
    { }
    protected StoredMutableLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    { }
    protected StoredMutableLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec)
    { }

    #region IStorageSiteMutableLibrary interface

    public bool IsReadOnly => IsSiteReadOnly;
    public bool Add(ICode code) => AddCode(code);
    public bool Add(IEnumerable<ICode> codes) => AddCodes(codes);
    public bool Move(Uri uri, Uri newUri) => MoveEntry(uri, newUri);
    public bool Remove(Uri uri) => RemoveEntry(uri);
    #endregion
  }

  /// <summary>
  /// Generic variant whose members forward to the same-named helpers of StoredLibrary&lt;TCode&gt;.
  /// </summary>
  public abstract class StoredMutableLibrary<TCode> : StoredLibrary<TCode>, IStorageSiteMutableLibrary
    where TCode : class, ICode
  {
    protected StoredMutableLibrary(Uri baseUri) : base(baseUri)
    { }
    protected StoredMutableLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
    { }
    protected StoredMutableLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    { }
    protected StoredMutableLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec)
    { }

    #region IStorageSiteMutableLibrary interface

    public bool IsReadOnly => IsSiteReadOnly;
    public bool Add(ICode code) => AddCode(code);
    public bool Add(IEnumerable<ICode> codes) => AddCodes(codes);
    public bool Move(Uri uri, Uri newUri) => MoveEntry(uri, newUri);
    public bool Remove(Uri uri) => RemoveEntry(uri);
    #endregion
  }

  /// <summary>
  /// Generic fast variant whose members forward to the same-named helpers of
  /// StoredFastLibrary&lt;TCode&gt;.
  /// </summary>
  public abstract class StorageSiteMutableFastLibrary<TCode> : StoredFastLibrary<TCode>, IStorageSiteMutableLibrary
    where TCode : class, ICode
  {
    protected StorageSiteMutableFastLibrary(Uri baseUri) : base(baseUri)
    { }
    protected StorageSiteMutableFastLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
    { }
    protected StorageSiteMutableFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    { }
    protected StorageSiteMutableFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec)
    { }

    #region IStorageSiteMutableLibrary interface

    public bool IsReadOnly => IsSiteReadOnly;
    public bool Add(ICode code) => AddCode(code);
    public bool Add(IEnumerable<ICode> codes) => AddCodes(codes);
    public bool Move(Uri uri, Uri newUri) => MoveEntry(uri, newUri);
    public bool Remove(Uri uri) => RemoveEntry(uri);
    #endregion
  }
}
