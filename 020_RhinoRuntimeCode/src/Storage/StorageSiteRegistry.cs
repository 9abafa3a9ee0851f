/*
 * Keeps the known storage sites keyed by identity and answers lookups by building narrower
 * registries. Sites can be narrowed by spec, predicate, type, file scheme, ability to open a given
 * type, writability, or how long a base they claim for a URI. Storage creation, library queries
 * and existence checks each resolve a URI by taking the first site from OfUri, then hand the work
 * to that site.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Annotations;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Storage
{
  public sealed class StorageSiteRegistry : SimpleRegistry<IStorageSite, StorageSiteIdentity, StorageSiteSpec, StorageSiteRegistry>
  {

    #region Lifetime
    public StorageSiteRegistry() { }

    StorageSiteRegistry(IDictionary<StorageSiteIdentity, IStorageSite> registry)
      : base(registry)
    { }
    #endregion

    public override void Register(IStorageSite storageSite)
    {
      // Registering an Id again with an object of the same type does nothing and keeps the first
      // instance, with no log entry or event. A different type under that Id throws
      // AlreadyRegisteredException.
      if (m_registry.TryGetValue(storageSite.Id, out IStorageSite existing))
      {
        if (storageSite.GetType() != existing.GetType()) throw new AlreadyRegisteredException($"Storage Site with id {storageSite.Id} is already registered");
        else return;
      }

      m_registry[storageSite.Id] = storageSite;
      RhinoCode.Logger.Info($"Storage Site Registered: {storageSite.Id}");
      OnRegistered(storageSite);
    }

    public override StorageSiteRegistry WherePasses([NotNull] StorageSiteSpec siteSpec)
    {
      if (siteSpec is null) throw new ArgumentNullException(nameof(siteSpec));

      // Each filter returns a new registry over the same site objects, keyed by Id. A null spec
      // throws ArgumentNullException.
      return new StorageSiteRegistry(
        m_registry.Values.Where(s => siteSpec.Matches(s.Id)).ToDictionary(s => s.Id)
      );
    }

    public override StorageSiteRegistry WherePasses(Func<IStorageSite, bool> predicate)
    {
      if (predicate is null) throw new ArgumentNullException(nameof(predicate));

      return new StorageSiteRegistry(
          m_registry.Values.Where(s => predicate(s)).ToDictionary(s => s.Id)
        );
    }

    public override StorageSiteRegistry OfType<T>()
    {
      return new StorageSiteRegistry(
          m_registry.Values.Where(s => s is T).ToDictionary(s => s.Id)
        );
    }

    public StorageSiteRegistry OfUri(Uri uri)
    {
      return new StorageSiteRegistry(
        m_registry.Values
        .Select(s =>
        {
          // Scores each site by the length of the base URI it claims, so a site claiming a base of
          // length 20 sorts ahead of one claiming length 8. Sites that claim nothing get a null
          // entry, which OfType drops after sorting.
          if (s.IsBaseOf(uri, out Uri baseUri))
            return new KeyValuePair<int, IStorageSite>(baseUri.GetLength(), s);
          
          return new KeyValuePair<int, IStorageSite>(0, null);
        })
        .OrderByDescending(t => t.Key)
        .Select(t => t.Value)
        .OfType<IStorageSite>()
        .ToDictionary(s => s.Id)
      );
    }

    public StorageSiteRegistry OfFileScheme()
    {
      return new StorageSiteRegistry(
        m_registry.Values.Where(s => s.Schemes.Contains(Uri.UriSchemeFile)).ToDictionary(s => s.Id)
      );
    }

    public StorageSiteRegistry WhereCanOpen<T>()
    {
      return new StorageSiteRegistry(
        m_registry.Values
        .Where(s => s.CanOpen<T>())
        .ToDictionary(s => s.Id)
      );
    }

    public StorageSiteRegistry WhereWritable()
    {
      return new StorageSiteRegistry(
        m_registry.Values
        .Where(s => !s.IsReadOnly)
        .ToDictionary(s => s.Id)
      );
    }

    /// <summary>
    /// Returns the first site whose schemes include file; the generic form also requires CanOpen
    /// for T. Both return null when no site qualifies.
    /// </summary>
    public IStorageSite LocalSite() => OfFileScheme().FirstOrDefault();
    public IStorageSite LocalSite<T>() => OfFileScheme().WhereCanOpen<T>().FirstOrDefault();

    public IStorage CreateStorage(Uri uri)
    {
      // Returns null when no site claims the URI or the site's Load returns null. Exceptions from
      // Load propagate here, whereas TryCreateStorage catches every exception and reports false.
      IStorageSite site = OfUri(uri).FirstOrDefault();
      if (site is not null)
      {
        IStorage storage = site.Load(uri);
        if (storage is not null)
          return storage;
      }
      return null;
    }

    public bool TryCreateStorage(Uri uri, out IStorage storage)
    {
      try
      {
        storage = CreateStorage(uri);
        return storage is not null;
      }
      catch
      {
        storage = null;
        return false;
      }
    }

    public bool TryQuerySites(Uri uri, out IStorageSite site)
    {
      site = null;
      IStorageSite firstSite = OfUri(uri).FirstOrDefault();
      if (firstSite is not null)
      {
        site = firstSite;
        return true;
      }
      return false;
    }

    public bool TryQuerySites(Uri uri, LanguageSpec querySpec, out IStorageSiteLibrary library)
    {
      library = null;
      if (TryQuerySites(uri, out IStorageSite site))
      {
        // Returns true once a site is found, even if Query returns null. A site that does not
        // support queries throws here rather than returning false.
        library = site.Query(uri, querySpec);
        return true;
      }
      return false;
    }

    public bool TryQuerySites(Uri uri, LanguageSpec querySpec, out IStorageSiteFastLibrary library)
    {
      library = null;
      if (TryQuerySites(uri, out IStorageSite site))
      {
        library = site.QueryFast(uri, querySpec);
        return true;
      }
      return false;
    }

    public bool TryExists(ICode code)
    {
      if (code == null) return false;
      return TryExists(code.Uri);
    }

    public bool TryExists(Uri uri)
    {
      // Guards against null and relative URIs. Exists(ICode) below reads code.Uri directly, so a
      // null code throws there.
      if (uri is null || !uri.IsAbsoluteUri) return false;
      return Exists(uri);
    }

    public bool Exists(ICode code)
    {
      Uri uri = code.Uri;
      return uri is not null && Exists(uri);
    }

    public bool Exists(Uri uri)
    {
      IStorageSite site = OfUri(uri).FirstOrDefault();
      return (site is not null && site.Exists(uri));
    }
  }
}
