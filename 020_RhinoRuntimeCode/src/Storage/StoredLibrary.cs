/*
 * Proxies a plain library obtained from a storage site. It only supplies QuerySite; all other
 * behaviour comes from StoredSiteLibrary.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Storage;

public abstract class StoredLibrary<TShelf, TPath, TCode> : StoredSiteLibrary<TShelf, TPath, TCode, IStorageSiteLibrary>
    where TShelf : LibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
{
    [DataConstructor()]
    protected StoredLibrary()
    {
    }

    protected StoredLibrary(Uri baseUri) : base(baseUri)
    {
    }

    protected StoredLibrary(Uri baseUri, LanguageSpec querySpec) : base(baseUri, querySpec)
    {
    }

    protected StoredLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    {
    }

    protected StoredLibrary(IStorageSite site, Uri baseUri, LanguageSpec querySpec) : base(site, baseUri, querySpec)
    {
    }

    protected override IStorageSiteLibrary QuerySite(IStorageSite site, Uri baseUri, LanguageSpec querySpec)
    {
        // Called once by the base constructor; the result becomes m_library and its Changed event
        // is forwarded.
        return site.Query(baseUri, querySpec);
    }
}
