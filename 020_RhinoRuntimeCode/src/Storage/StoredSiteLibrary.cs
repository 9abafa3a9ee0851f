/*
 * Wraps a library that a storage site returns for a base URI and delegates to it. Membership,
 * events, filters, signature, hidden-file handling and equality all come from that inner library.
 * Writes go to the storage site itself, and only for URIs under the inner library's base.
 * Subclasses choose the kind of inner library through QuerySite. A change in the inner library is
 * re-raised as this library's change.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Storage;

public abstract class StoredSiteLibrary<TShelf, TPath, TCode, TStorageSiteLibrary> : LibraryProxy<TShelf, TPath, TCode, TStorageSiteLibrary>, IStorageSiteLibrary
    where TShelf : LibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
    where TStorageSiteLibrary : IStorageSiteLibrary
{
    /// <summary>
    /// The site that writes, moves and deletes go to; it stays null when the data constructor is
    /// used.
    /// </summary>
    protected readonly IStorageSite m_site;
    protected abstract TStorageSiteLibrary QuerySite(IStorageSite site, Uri baseUri, LanguageSpec querySpec);
    protected LanguageSpec m_spec = LanguageSpec.Any;

    [DataConstructor()]
    protected StoredSiteLibrary()
    {
    }

    protected StoredSiteLibrary(Uri baseUri) : this(baseUri, LanguageSpec.Any)
    {
    }

    /// <summary>
    /// The proxy base gets the directory form of the URI, but the site is queried with the URI as
    /// given.
    /// </summary>
    protected StoredSiteLibrary(Uri baseUri, LanguageSpec querySpec) : base(baseUri.ToDirectoryUri())
    {
        // Uses the first registered site that accepts the URI; if none does, construction fails
        // with StorageSiteException.
        var site = RhinoCode.StorageSites.OfUri(baseUri).FirstOrDefault();
        if (site != null)
        {
            this.m_site = site;
            this.m_spec = querySpec;
            m_library = QuerySite(site, baseUri, querySpec);
            // Re-raises the inner library's change notifications as this library's own change.
            m_library.Changed += (ILibrary l) =>
            {
                OnLibraryChanged();
            };
        }
        else
        {
            throw new StorageSiteException($"Error querying library from {baseUri}", baseUri);
        }
    }

    protected StoredSiteLibrary(IStorageSite site, Uri baseUri) : this(site, baseUri, LanguageSpec.Any)
    {
    }

    /// <summary>
    /// Uses the given site directly and skips the registry lookup, so this constructor never throws
    /// StorageSiteException.
    /// </summary>
    protected StoredSiteLibrary(IStorageSite site,
        Uri baseUri, LanguageSpec querySpec) : base(baseUri.ToDirectoryUri())
    {
        this.m_site = site;
        this.m_spec = querySpec;
        m_library = QuerySite(site, baseUri, querySpec);
        m_library.Changed += (ILibrary l) =>
        {
            OnLibraryChanged();
        };
    }

    /// <summary>
    /// Forwarded so that hidden-file handling is decided by the inner library.
    /// </summary>
    public virtual bool EnumerateHidden
    {
        get => m_library.EnumerateHidden;
        set => m_library.EnumerateHidden = value;
    }

    public override bool ContainsCode(ICode code)
    {
        return m_library.ContainsCode(code);
    }
    public override bool ContainsCode(Guid id)
    {
        return m_library.ContainsCode(id);
    }

    /// <summary>
    /// Enabling events here enables them on the inner library, which is where any watching happens.
    /// </summary>
    public override bool Events
    {
        get => m_library.Events;
        set => m_library.Events = value;
    }
    public override LibraryEventFilter EventsFilter
    {
        get => m_library.EventsFilter;
        set => m_library.EventsFilter = value;
    }

    public override string Signature => m_library.Signature;

    protected bool IsSiteReadOnly => m_site.IsReadOnly;

    protected bool AddCode(ICode code)
    {
        // A code without a URI is an error here, not a false result.
        if (code.Uri == null)
            throw new LibraryException("Code does not have valid url");

        if (m_library.Base.IsBaseOf(code.Uri))
        {
            var storage = m_site.Store(code.Uri);
            if (storage != null)
            {
                // Stores the code's text as char data at the URI the site resolved.
                storage.Store(new StorageCharData(code.Text));
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// An empty sequence returns true. A failure returns false at once, leaving earlier codes
    /// already written.
    /// </summary>
    protected bool AddCodes(IEnumerable<ICode> codes)
    {
        foreach (var code in codes)
        {
            if (!this.AddCode(code))
                return false;
        }
        return true;
    }

    protected bool MoveEntry(Uri uri, Uri newUri)
    {
        // Both URIs must lie under the base; the short-circuit means the site is never asked to
        // move anything otherwise.
        return m_library.Base.IsBaseOf(uri) && m_library.Base.IsBaseOf(newUri) && m_site.Move(uri, newUri);
    }

    protected bool RemoveEntry(Uri uri)
    {
        // A URI outside the base returns false without calling Delete.
        return m_library.Base.IsBaseOf(uri) && m_site.Delete(uri);
    }

    /// <summary>
    /// Equality is decided entirely by the inner library.
    /// </summary>
    public override bool Equals(ILibrary? other) => m_library.Equals(other);
}
