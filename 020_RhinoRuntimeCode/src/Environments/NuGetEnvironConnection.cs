/*
 * Answers package queries for a NuGet environment: local queries read a cache of installed
 * packages, and remote queries search the NuGet package repository. Every query first calls
 * EnsureCache, which fills the cache on first use and returns false once the connection is
 * disposed, so the query then yields nothing. Results are produced lazily, and the cancellation
 * token is checked between items, so a cancelled enumeration simply ends early.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using NuGet.Common;
using NuGet.Protocol.Core.Types;

using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Environments
{
  public class NuGetEnvironConnection : EnvironConnection<NuGetEnviron>
  {
    /// <summary>
    /// Number of search results requested when the query options give no limit.
    /// </summary>
    static protected readonly int s_defaultLimit = 25;

    /// <summary>
    /// An empty array means the cache is not loaded yet, so an environment with nothing installed
    /// is queried again on each call.
    /// </summary>
    protected NuGetPackage[] m_installed = Array.Empty<NuGetPackage>();
    protected bool m_disposed;

    public NuGetEnvironConnection(NuGetEnviron environ, ConnectionContext context)
      : base(environ, context) { }

    public override IEnumerable<IPackageInfo> QueryLocal(CancellationToken token)
    {
      if (!EnsureCache(token))
        yield break;

      foreach (var package in m_installed)
      {
        if (token.IsCancellationRequested)
          yield break;

        yield return package;
      }
    }

    public override IEnumerable<IPackageInfo> QueryLocal(IEnumerable<PackageSpec> specs, CancellationToken token)
    {
      if (!EnsureCache(token))
        yield break;

      foreach (var spec in specs)
      {
        bool specHasVersion = spec.HasVersion;
        // Each spec is matched and sorted by id and then version on its own, so a package that
        // matches two specs is yielded twice.
        foreach (var package in m_installed
          .Where(p => IsMatch(p, spec, specHasVersion))
          .OrderBy(p => p.Id).ThenBy(p => p.Version))
        {
          if (token.IsCancellationRequested)
            yield break;

          yield return package;
        }
      }
    }

    public override IEnumerable<IPackageInfo> Query(IEnumerable<PackageSpec> specs, EnvironQueryOptions options, CancellationToken token)
    {
      if (!EnsureCache(token))
      {
        yield break;
      }

      foreach (var spec in specs)
      {
        if (token.IsCancellationRequested)
        {
          yield break;
        }

        // Blocks until the async search finishes. The search uses CancellationToken.None, so
        // cancellation only takes effect between specs.
        var results = TaskExtensions.RunSync(() => SearchPackagesAsync(spec, options));
        foreach (var result in results)
        {
          yield return result;
        }
      }
    }

    static protected async Task<NuGetPackageInfo[]> SearchPackagesAsync(PackageSpec spec, EnvironQueryOptions options)
    {
      // For example, a null Limit requests 25 results.
      int limit = options.Limit ?? s_defaultLimit;

      var resource = await NuGetAPI.Repository
        .GetResourceAsync<PackageSearchResource>()
        .ConfigureAwait(false);

      var results = await resource
        .SearchAsync(spec.Id, new SearchFilter(includePrerelease: false), 0, limit, NullLogger.Instance, CancellationToken.None)
        .ConfigureAwait(false);

      var pinfos = new List<NuGetPackageInfo>();
      bool has_version = spec.HasVersion;
      foreach (var pkg in results)
      {
        var pkg_id = pkg.Identity.Id;
        var pkg_version = NuGetPackageVersion.CreateFrom(pkg.Identity.Version);

        // Without a version, every search hit is kept, including hits whose id differs from the
        // spec id.
        if (has_version)
        {
          if (!spec.Id.Equals(pkg_id, StringComparison.OrdinalIgnoreCase) || !spec.Matches(pkg_version))
          {
            continue;
          }
        }

        var pinfo = new NuGetPackageInfo(pkg_id, pkg_version, pkg.Title, pkg.Summary);
        pinfos.Add(pinfo);
      }

      return pinfos.ToArray();
    }

    protected bool IsMatch(NuGetPackage package, PackageSpec spec, bool hasVersion)
    {
      if (hasVersion)
        return package.Id.Equals(spec.Id, StringComparison.OrdinalIgnoreCase) && spec.Matches(package.Version);

      // Dots are removed from both ids before a case-insensitive substring test, so spec
      // "CoreUtils" matches package "My.Core.Utils".
      string id = package.Id.Replace(".", string.Empty);
      string specId = spec.Id.Replace(".", string.Empty);

      return id.ContainsIgnoreCase(specId);
    }

    protected bool EnsureCache(CancellationToken token)
    {
      if (m_disposed)
        return false;

      if (m_installed.Length > 0)
        return true;

      // Cancellation is checked only after the full query returns, and a cancelled result is
      // discarded, leaving the cache unfilled.
      var installed = m_environ.QueryPackages().ToArray();
      if (token.IsCancellationRequested)
        return false;

      // Packages are grouped by id, and only the highest NuGetVersion of each is kept. OfType then
      // drops any null entries.
      m_installed = installed
        .GroupBy(i => i.Id)
        .Select(g => g.OrderByDescending(i => i.NuGetVersion).FirstOrDefault())
        .OfType<NuGetPackage>()
        .ToArray();

      return true;
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        // Setting this flag makes later EnsureCache calls return false, so every query after
        // disposal is empty.
        m_disposed = true;
        m_installed = Array.Empty<NuGetPackage>();
      }

      base.Dispose(disposing);
    }

    protected class NuGetPackageInfo : PackageInfo
    {
      public NuGetPackageInfo(string id, NuGetPackageVersion version, string title, string description)
        : base(id, version, title, description) { }
    }
  }
}
