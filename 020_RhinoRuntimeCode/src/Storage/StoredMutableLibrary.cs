/*
 * Exposes adding, moving and removing codes as public operations. Each one delegates to a
 * protected helper in StoredSiteLibrary, which checks that the URIs lie under the library base and
 * writes through the storage site.
 */
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Storage;

public abstract class StoredMutableLibrary<TShelf, TPath, TCode> : StoredLibrary<TShelf, TPath, TCode>, IStorageSiteMutableLibrary
    where TShelf : LibraryShelf<TPath, TCode> 
    where TPath : class, ILibraryPath 
    where TCode : class, ICode
{
    protected StoredMutableLibrary(Uri baseUri) : base(baseUri)
    {
    }

    protected StoredMutableLibrary(Uri baseUri, Languages.LanguageSpec querySpec) : base(baseUri, querySpec)
    {
    }

    protected StoredMutableLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri)
    {
    }

    protected StoredMutableLibrary(IStorageSite site, Uri baseUri, Languages.LanguageSpec querySpec) : base(site, baseUri, querySpec)
    {
    }

    /// <summary>
    /// Reflects the storage site, not the inner library.
    /// </summary>
    public bool IsReadOnly => IsSiteReadOnly;

    public bool Add(ICode code)
    {
        return AddCode(code);
    }
    /// <summary>
    /// Stops at the first code that fails to store; codes stored before it remain stored.
    /// </summary>
    public bool Add(IEnumerable<ICode> codes)
    {
        return AddCodes(codes);
    }
    public bool Move(Uri uri, Uri newUri)
    {
        return MoveEntry(uri, newUri);
    }
    public bool Remove(Uri uri)
    {
        return RemoveEntry(uri);
    }
}
