/*
 * Defines a read-only web storage site for console use whose only working operation is loading,
 * which returns one HttpStorage per URI from a process-wide cache. Query, QueryFast, Make, Move,
 * Remove, Open and Reveal all throw NotSupportedException, and CanOpen reports false. Every URI
 * reports Normal file attributes, whatever it points to.
 */
using System;
using System.Collections.Generic;
using System.IO;

using Rhino.Runtime.Code.Platform;

namespace Rhino.Runtime.Code.Storage.Remote
{
  public sealed class ConsoleHttpStorageSite : HttpStorageSite
  {
    #region Statics
    /// <summary>
    /// Static, so every instance in the process shares it. It is keyed by URI, and no code in this
    /// class removes an entry. Whichever instance first loads a URI fixes the Host that its
    /// HttpStorage carries.
    /// </summary>
    private static readonly Dictionary<Uri, HttpStorage> s_cache = new Dictionary<Uri, HttpStorage>();
    #endregion
    public override StorageSiteIdentity Id { get; } = new StorageSiteIdentity("Web", "teltera.console.http");
    public override bool IsReadOnly { get; } = true;

    #region Lifetime
    public ConsoleHttpStorageSite(Host host) : base(host) { }
    #endregion

    #region IStorageSite
    public override IStorageSiteLibrary Query(Uri uri, Languages.LanguageSpec querySpec) => throw new NotSupportedException("This method is not supported.");
    public override IStorageSiteFastLibrary QueryFast(Uri uri, Languages.LanguageSpec querySpec) => throw new NotSupportedException("This method is not supported.");
    public override FileAttributes GetAttributes(Uri uri) => FileAttributes.Normal;
    public override HttpStorage Load(Uri uri)
    {
      // A cache hit returns the same HttpStorage object, so repeated loads of one URI share its
      // state, such as its last fetch time.
      if (s_cache.TryGetValue(uri, out HttpStorage storage))
        return storage;

      try
      {
        // The entry is stored only after the constructor returns. A URI that HttpStorage rejects,
        // such as one with an ftp scheme, therefore leaves no cache entry. The error surfaces as a
        // StorageSiteException carrying the URI and the inner error.
        s_cache[uri] = new HttpStorage(Host, uri);
        return s_cache[uri];
      }
      catch (Exception err)
      {
        throw new StorageSiteException($"Error loading from {uri}", uri, err);
      }
    }
    public override bool Make(Uri uri) => throw new NotSupportedException("This method is not supported.");
    public override bool Move(Uri uri, Uri newUri) => throw new NotSupportedException("This method is not supported.");
    public override bool Remove(Uri uri) => throw new NotSupportedException("This method is not supported.");
    public override bool CanOpen<TControl>() => false;
    public override IStorageSiteContext Open<TControl>(TControl _1, StorageSiteTheme _2) => throw new NotSupportedException("This method is not supported.");
    public override void Reveal<TControl>(Uri uri) => throw new NotSupportedException("This method is not supported.");
    #endregion
  }
}
