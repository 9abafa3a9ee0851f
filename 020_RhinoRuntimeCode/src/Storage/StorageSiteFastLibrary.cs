/*
 * Adds lazy expand and reduce to a storage-site library by asking the site for a fast library and
 * forwarding each IFastLibrary call to it. The generic subclass wraps every code the inner library
 * returns with CreateEntry, both in direct listings and inside traversal shelves, so callers see
 * typed entries.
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
  public abstract class StorageSiteFastLibrary : StorageSiteLibrary, IFastLibrary
  {
    public StorageSiteFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }
    public StorageSiteFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec) { }

    public bool IsExpanded(ILibraryPath path)
    {
      // These casts assume QuerySiteLibrary below produced an IFastLibrary; any other wrapped
      // library makes them throw InvalidCastException.
      return ((IFastLibrary)m_library).IsExpanded(path);
    }

    public void Expand(ILibraryPath path)
    {
      ((IFastLibrary)m_library).Expand(path);
    }

    public void Expand(ILibraryPath path, ILibraryFilter filter)
    {
      ((IFastLibrary)m_library).Expand(path, filter);
    }

    public void Reduce(ILibraryPath path)
    {
      ((IFastLibrary)m_library).Reduce(path);
    }

    protected override ILibrary QuerySiteLibrary(Uri baseUri, LanguageSpec languageSpec)
    {
      // Called from the base constructor, so it runs before this class's constructor bodies.
      return m_site.QueryFast(baseUri, languageSpec);
    }
  }

  public abstract class StorageSiteFastLibrary<TCode> : StorageSiteFastLibrary, IEnumerable<TCode> where TCode : class, ICode
  {
    protected abstract TCode CreateEntry(ICode code);

    public StorageSiteFastLibrary(IStorageSite site, Uri baseUri) : base (site, baseUri) {}
    public StorageSiteFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec) {}

    /// <summary>
    /// Select is deferred, so CreateEntry runs again on every enumeration and yields new wrapper
    /// objects each time.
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
      // Rebuilds the shelf with fresh LibraryPath objects from each Uri and typed entries, keeping
      // the inner shelf's structure.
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
