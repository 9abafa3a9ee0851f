/*
 * Variant of StoredLibrary whose wrapped library comes from the site's QueryFast, with path
 * expansion and reduction forwarded to that library.
 */
using System;
using System.Collections.Concurrent;

using Rhino.Runtime.Code.Collections;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  public abstract class StoredFastLibrary : StoredLibrary, IStorageSiteFastLibrary
  {
    protected StoredFastLibrary(Uri baseUri) : base(baseUri)
    { }
    protected StoredFastLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
    { }
    protected StoredFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    { }
    protected StoredFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) : base(site, baseUri, languageSpec)
    { }

    /// <summary>
    /// Called from the base constructor, so the wrapped library is already the fast one once
    /// construction finishes.
    /// </summary>
    protected override ILibrary QuerySite(IStorageSite site, Uri baseUri, LanguageSpec languageSpec) =>
      site.QueryFast(baseUri, languageSpec);

    #region IFastLibrary interface

    /// <summary>
    /// Each call casts the wrapped library to IFastLibrary; if QueryFast returned an object that
    /// does not implement it, the cast throws InvalidCastException.
    /// </summary>
    public bool IsExpanded(ILibraryPath path) => ((IFastLibrary)m_library).IsExpanded(path);
    public void Expand(ILibraryPath path) => ((IFastLibrary)m_library).Expand(path);
    public void Expand(ILibraryPath path, ILibraryFilter filter) => ((IFastLibrary)m_library).Expand(path, filter);
    public void Reduce(ILibraryPath path) => ((IFastLibrary)m_library).Reduce(path);

    #endregion
  }
}
