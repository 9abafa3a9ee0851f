/*
 * Proxies a fast library obtained from a storage site. The shared base class queries the site
 * through QuerySite and keeps the result in m_library. This class adds the fast-library operations
 * IsExpanded, both Expand overloads and Reduce, and forwards each one unchanged to that inner
 * library.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage;

public abstract class StoredFastLibrary<TShelf, TPath, TCode> : StoredSiteLibrary<TShelf, TPath, TCode, IStorageSiteFastLibrary>, IStorageSiteFastLibrary, IStorageSiteLibrary
    where TShelf : LibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
{
    [DataConstructor()]
    protected StoredFastLibrary()
    {
    }

    protected StoredFastLibrary(Uri baseUri) : base(baseUri)
    {
    }

    protected StoredFastLibrary(Uri baseUri, LanguageSpec querySpec) : base(baseUri, querySpec)
    {
    }

    protected StoredFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    {
    }

    protected StoredFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec querySpec) : base(site, baseUri, querySpec)
    {
    }

    /// <summary>
    /// These forwarders depend on m_library being set, which happens in the site-querying
    /// constructors of the base class.
    /// </summary>
    public bool IsExpanded(ILibraryPath path)
    {
        return m_library.IsExpanded(path);
    }

    public Task Expand(ILibraryPath path, CancellationToken token)
    {
        return m_library.Expand(path, token);
    }

    public Task Expand(ILibraryPath path, ILibraryFilter filter, CancellationToken token)
    {
        return m_library.Expand(path, filter, token);
    }

    public Task Reduce(ILibraryPath path, CancellationToken token)
    {
        return m_library.Reduce(path, token);
    }

    /// <summary>
    /// Asks the site for its fast variant; the base class calls this once during construction with
    /// the raw base URI and spec.
    /// </summary>
    protected override IStorageSiteFastLibrary QuerySite(IStorageSite site, Uri baseUri, LanguageSpec querySpec)
    {
        return site.QueryFast(baseUri, querySpec);
    }
}
