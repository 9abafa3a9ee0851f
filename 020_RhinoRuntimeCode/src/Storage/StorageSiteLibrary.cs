/*
 * Presents a library held by a storage site as a stored library: reads, traversal, event settings
 * and serialization pass through to an inner library the site supplies, while writes go to the
 * site itself. Add, Move and Remove act only on Uris under the inner library's Base and report
 * false otherwise. Change events from the inner library are re-raised with this wrapper as the
 * sender, and the generic subclass wraps each code it hands out through CreateEntry.
 */
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using System;
using System.Linq;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Storage
{
  public abstract class StorageSiteLibrary : ILibrary, IStoredLibrary
  {
    /// <summary>
    /// The site performs the store, delete and move operations and decides IsReadOnly.
    /// </summary>
    protected readonly IStorageSite m_site;
    /// <summary>
    /// Inner library that answers every query; assigned once in the constructor.
    /// </summary>
    protected readonly ILibrary m_library;

    public StorageSiteLibrary(IStorageSite site, Uri baseUri) : this(site, baseUri, LanguageSpec.Any) { }

    public StorageSiteLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec)
    {
      m_site = site;
      // A virtual call made during construction, so an override runs before derived constructor
      // bodies have run.
      m_library = QuerySiteLibrary(baseUri, languageSpec);
      // Subscribers see this wrapper rather than the inner library as the changed library.
      m_library.Changed += (l) => Changed?.Invoke(this);
    }

    #region IStoredLibrary

    public virtual Uri Base
    {
      get { return m_library.Base; }
    }

    public virtual LanguageSpec LanguageSpec
    {
      get { return m_library.LanguageSpec; }
      set { m_library.LanguageSpec = value; }
    }

    public virtual IEnumerable<ILibraryPath> Paths
    {
      get { return m_library.Paths; }
    }

    public virtual IEnumerable<ICode> Codes
    {
      get { return m_library.Codes; }
    }

    public virtual IEnumerable<ICode> this[ILibraryPath path]
    {
      get { return m_library[path]; }
    }

    public virtual ILibraryShelf Traverse()
    {
      return m_library.Traverse();
    }

    public virtual ILibraryShelf Traverse(ILibraryPath path)
    {
      return m_library.Traverse(path);
    }

    public virtual bool Events
    {
      get { return m_library.Events; }
      set { m_library.Events = value; }
    }

    public virtual LibraryEventFilter EventsFilter
    {
      get { return m_library.EventsFilter; }
      set { m_library.EventsFilter = value; }
    }

    public event LibraryEventHandler Changed;

    public string Signature
    {
      get { return m_library.Signature; }
    }

    public bool Equals(ILibrary other)
    {
      // Compares the inner library, not this wrapper, with the other library.
      return m_library.Equals(other);
    }

    public bool IsReadOnly
    {
      get { return m_site.IsReadOnly; }
    }

    public bool Add(ICode code)
    {
      if (code.Uri is null)
      {
        throw new LibraryException("Code does not have valid url");
      }

      // Codes outside Base return false, as do codes the site gives no storage for.
      if (m_library.Base.IsBaseOf(code.Uri))
      {
        IStorage storage = m_site.Store(code.Uri);
        if (!(storage is null))
        {
          storage.Store(new StorageCharData(code.Text));
          return true;
        }
      }

      return false;
    }

    public bool Add(IEnumerable<ICode> codes)
    {
      foreach (ICode code in codes)
      {
        // Stops at the first failure; codes already stored stay stored, and later ones are not
        // attempted.
        if (!Add(code))
        {
          return false;
        }
      }

      return true;
    }

    public bool Move(Uri uri, Uri newUri)
    {
      // Both Uris must lie under Base; the short-circuit means the site is not asked when either
      // is outside.
      return m_library.Base.IsBaseOf(uri)
        && m_library.Base.IsBaseOf(newUri)
        && m_site.Move(uri, newUri);
    }

    public bool Remove(Uri uri)
    {
      // The site is asked to delete only when the Uri lies under Base.
      return m_library.Base.IsBaseOf(uri) && m_site.Delete(uri);
    }

    protected virtual ILibrary QuerySiteLibrary(Uri baseUri, LanguageSpec languageSpec)
    {
      return m_site.Query(baseUri, languageSpec);
    }

    public virtual void Read(IReader reader)
    {
      m_library?.Read(reader);
    }

    public virtual void Write(IWriter writer)
    {
      m_library?.Write(writer);
    }

    #endregion IStoredLibrary
  }

  public abstract class StorageSiteLibrary<TCode> : StorageSiteLibrary, IEnumerable<TCode> where TCode : class, ICode
    {
    protected abstract TCode CreateEntry(ICode code);

    public StorageSiteLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) {}
    public StorageSiteLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec) {}

    /// <summary>
    /// Each enumeration calls CreateEntry afresh for every code, so entries are new objects each
    /// time.
    /// </summary>
    public override IEnumerable<ICode> Codes
    {
      [SuppressMessage("Style", "IDE0018:内联变量声明", Justification = "<挂起>")]
      get { return m_library.Codes.Select(c => CreateEntry(c)); }
    }

    public override IEnumerable<ICode> this[ILibraryPath path]
    {
      [SuppressMessage("Style", "IDE0018:内联变量声明", Justification = "<挂起>")]
      get { return m_library[path].Select(c => CreateEntry(c)); }
    }

    public override ILibraryShelf Traverse()
    {
      ILibraryShelf shelf = m_library.Traverse();
      // Copies the shelf's path and sub-paths into new LibraryPath objects and wraps its codes
      // with CreateEntry.
      return new LibraryShelf<TCode>(
        new LibraryPath(shelf.Path.Uri),
        shelf.Paths.Select(p => new LibraryPath(p.Uri)),
        shelf.Codes.Select(c => CreateEntry(c)));
    }

    public override ILibraryShelf Traverse(ILibraryPath path)
    {
      ILibraryShelf shelf = m_library.Traverse(path);
      return new LibraryShelf<TCode>(
        new LibraryPath(shelf.Path.Uri),
        shelf.Paths.Select(p => new LibraryPath(p.Uri)),
        shelf.Codes.Select(c => CreateEntry(c)));
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    public IEnumerator<TCode> GetEnumerator()
    {
      return m_library.Codes.Select(c => CreateEntry(c)).GetEnumerator();
    }
  }
}
