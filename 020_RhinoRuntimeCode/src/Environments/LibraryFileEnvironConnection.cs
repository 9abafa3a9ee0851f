/*
 * Builds and serves the list of library files available locally: the platform's user packages plus
 * the assemblies loaded in the current app domain. Loaded assemblies whose name matches a user
 * package's file name are left out. Both QueryLocal overloads call EnsureCache first, which fills
 * m_libraries once and reuses it while it is non-empty. Remote Query returns nothing, and after
 * disposal the cache is cleared and queries yield nothing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Environments
{
  public class LibraryFileEnvironConnection : EnvironConnection<LibraryFileEnviron>
  {
    protected static readonly int s_defaultLimit = 25;

    protected bool m_disposed;

    /// <summary>
    /// An empty array means the cache is not built yet, so if the built list is itself empty,
    /// EnsureCache rebuilds it on every call.
    /// </summary>
    protected LibraryFile[] m_libraries = Array.Empty<LibraryFile>();

    public LibraryFileEnvironConnection(LibraryFileEnviron environ, ConnectionContext context)
      : base(environ, context)
    {
      RequiresWeb = false;
    }

    public override IEnumerable<IPackageInfo> QueryLocal(CancellationToken token)
    {
      if (!EnsureCache(token)) { yield break; }

      foreach (var result in m_libraries)
      {
        if (token.IsCancellationRequested) { break; }
        yield return result;
      }
    }

    public override IEnumerable<IPackageInfo> QueryLocal(IEnumerable<PackageSpec> specs, CancellationToken token)
    {
      if (!EnsureCache(token)) { yield break; }

      foreach (var spec in specs)
      {
        // Matches by case-insensitive substring of Id, so a spec "Core" matches both "System.Core"
        // and "Foo.Core.dll". A file that matches several specs is yielded once for each spec.
        IEnumerable<LibraryFile> matches = m_libraries.Where(f => f.Id.ContainsIgnoreCase(spec.Id));

        foreach (var match in matches)
        {
          if (token.IsCancellationRequested) { yield break; }
          yield return match;
        }
      }
    }

    public override IEnumerable<IPackageInfo> Query(IEnumerable<PackageSpec> specs, EnvironQueryOptions options, CancellationToken token)
    {
      return [];
    }

    protected bool EnsureCache(CancellationToken token)
    {
      if (m_disposed) { return false; }
      if (m_libraries.Length > 0) { return true; }

      IEnumerable<LibraryFile> userDeps = RhinoCode.Platforms.GetPackages();

      // Extensions are dropped so that a user package "Foo.dll" shadows a loaded assembly named
      // "Foo".
      HashSet<string> userDepNames = userDeps
        .Select(l => Path.GetFileNameWithoutExtension(l.Id))
        .ToHashSet();

      LibraryFile[] loadedAssemblies = AppDomain.CurrentDomain.GetAssemblies()
        .Where(a => !userDepNames.Contains(a.GetName().Name))
        .Select(a => new LoadedLibraryFile(a))
        .ToArray();

      // The check comes before assignment, so a cancelled build leaves the cache empty rather than
      // partly filled.
      if (token.IsCancellationRequested) { return false; }

      m_libraries = userDeps.Concat(loadedAssemblies).ToArray();
      return true;
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        m_disposed = true;
        m_libraries = Array.Empty<LibraryFile>();
      }

      base.Dispose(disposing);
    }
  }
}
