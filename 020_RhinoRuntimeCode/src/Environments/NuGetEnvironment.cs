/*
 * Installs, finds and reads NuGet packages in a single shared packages folder. NuGetEnvirons owns
 * that folder's one NuGetEnviron and lists the repositories it pulls from: each existing
 * search-path folder, then the online repository when enabled. NuGetEnviron looks packages up
 * under lower-cased id and version folders. To install, it walks those repositories in order,
 * extracts the first matching .nupkg into the folder, then installs the package's missing
 * dependencies for the running framework recursively. NuGetPackage reads the extracted .nuspec and
 * lib folders, choosing the nearest framework group for dependencies and libraries.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Threading;
using System;
using NuGet.Common;
using NuGet.Frameworks;
using NuGet.Packaging.Core;
using NuGet.Packaging.Signing;
using NuGet.Packaging;
using NuGet.Protocol.Core.Types;
using NuGet.Protocol;
using NuGet.Versioning;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// The NuGet package environments. One environ is shared, the user's packages folder under
  /// the runtime directory. Its search paths are local package sources (folders of .nupkg files)
  /// asked before the online repository.
  /// </summary>
  public class NuGetEnvirons : Environs<NuGetEnviron, NuGetPackageSpec, NuGetPackage, NuGetEnvironConnection>
  {
    /// <summary>
    /// Built once. Constructing it creates the packages folder under RhinoCode.Directory.
    /// </summary>
    public static NuGetEnvirons User { get; } = new NuGetEnvirons(Path.Combine(RhinoCode.Directory, "nuget", "packages"));

    /// <summary>
    /// Makes sure the assemblies codes of a framework compile against are there. Codes of the
    /// running .NET Framework compile against the assemblies the runtime holds; other frameworks
    /// take their reference-assembly package.
    /// </summary>
    public static void EnsureReferenceAssemblies(TargetFramework framework)
    {
      // Only the Kind is compared, not the version, so any .NET Core framework returns here when
      // the runtime is .NET Core.
      if (framework is null || framework.Kind == RhinoCode.GetTargetRuntimeFramework().Kind)
        return;

      // Frameworks of any other kind return without installing anything.
      if (framework.Kind == TargetFramework.Kinds.NETCore)
      {
        // A framework with Major 8 and Minor 0 gives the spec version text "8.0".
        var spec = new PackageSpec("Microsoft.NETCore.App.Ref", $"{framework.Major}.{framework.Minor}");
        if (!User.Contains(spec))
          User.AddPackages(new[] { spec });
      }
    }

    public NuGetEnvirons(string packagesPath)
    {
      // Shared is set here, before any query, with the id "global" that OfIdentity compares
      // against.
      Shared = new NuGetEnviron(this, "global", packagesPath);
    }

    public override EnvironsIdentity Id { get; } = new EnvironsIdentity("NuGet", "rhinocode.builtin.nuget");

    public override NuGetEnviron Shared { get; }

    /// <summary>
    /// Whether packages missing from the local sources are asked of the online repository.
    /// </summary>
    public bool UseOnlineRepository { get; set; } = true;

    /// <summary>
    /// Lazy, so SearchPaths and UseOnlineRepository are read again on each install. InstallAsync
    /// takes the first source that yields a match, which puts local folders ahead of the online
    /// one. Search paths that do not exist are skipped silently.
    /// </summary>
    public IEnumerable<SourceRepository> GetRepositories()
    {
      foreach (var path in SearchPaths.Where(Directory.Exists))
        yield return Repository.Factory.GetCoreV3(path);

      if (UseOnlineRepository)
        yield return NuGetAPI.Repository;
    }

    public override IEnumerable<NuGetEnviron> QueryEnvirons()
    {
      yield return Shared;
    }

    /// <summary>
    /// A null id or "global" gives Shared; any other id gives null.
    /// </summary>
    public override NuGetEnviron OfIdentity(string environId)
      => environId is null || environId == Shared.Id ? Shared : null;

    /// <summary>
    /// Every name resolves to the shared packages folder.
    /// </summary>
    public override NuGetEnviron CreateEnviron(string environId) => Shared;

    /// <summary>
    /// The shared packages folder stays.
    /// </summary>
    public override bool DeleteEnviron(NuGetEnviron environ) => false;

    /// <summary>
    /// A directive names one package as "PackageName, 1.2.3" (the version is optional).
    /// </summary>
    public override IEnumerable<PackageSpecDirective> GetDirectives(string directiveText)
    {
      // The whole trimmed text becomes one spec, and blank text yields no directive.
      if (!string.IsNullOrWhiteSpace(directiveText))
        yield return CreateDirectiveOfFamily(new PackageSpec[] { new NuGetPackageSpec(directiveText.Trim()) }, directiveText);
    }

    public override IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<IPackageInfo> pkgInfos)
      => GetDirectives(pkgInfos.Select(i => (PackageSpec)new NuGetPackageSpec(i)));

    public override IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<PackageSpec> pkgSpecs)
    {
      var specs = pkgSpecs.ToArray();
      // No specs yields no directive. Otherwise all specs go into one directive whose text joins
      // them with ", ".
      if (specs.Length > 0)
        yield return CreateDirectiveOfFamily(specs, string.Join(", ", specs.Select(s => s.ToString())));
    }

    /// <summary>
    /// The connection is always bound to Shared, whatever the context.
    /// </summary>
    public override NuGetEnvironConnection Connect(ConnectionContext context) => new NuGetEnvironConnection(Shared, context);
  }

  /// <summary>
  /// The packages of a NuGet packages folder (&lt;id&gt;/&lt;version&gt;/, ids lower-cased).
  /// Packages it lacks are fetched from the sources of its environs: the local folders set as
  /// search paths first, then the online repository when the machine is online.
  /// </summary>
  public class NuGetEnviron : FolderEnviron<NuGetPackage, NuGetEnvironConnection>
  {
    /// <summary>
    /// The framework a set of packages asks for: none when every package has libraries for the
    /// code framework, else the preferred .NET Core framework when every package has libraries
    /// for that.
    /// </summary>
    public static bool TryGetTargetFramework(TargetFramework codeFramework, IEnumerable<NuGetPackage> packages, out TargetFramework framework)
    {
      // Set first so that every false return leaves the code framework in place.
      framework = codeFramework;
      var pkgs = packages.ToArray();
      // True when each package has at least one library for fw on the target architecture.
      bool HasLibraries(TargetFramework fw) => pkgs.All(p => p.GetLibraries(fw, RhinoCode.TargetArchitecture).Any());

      // An empty set or one that already fits the code framework needs no switch.
      if (pkgs.Length == 0 || HasLibraries(codeFramework))
        return false;

      var netcore = RhinoCode.PreferredNETCoreFramework;
      // With code framework net48 and packages holding only .NET Core libraries, framework becomes
      // the preferred .NET Core one and the result is true.
      if (netcore != codeFramework && HasLibraries(netcore))
      {
        framework = netcore;
        return true;
      }
      return false;
    }

    /// <summary>
    /// Supplies the repositories that InstallAsync searches.
    /// </summary>
    readonly NuGetEnvirons m_environs;

    public NuGetEnviron(NuGetEnvirons environs, string id, string location) : base(id, location)
    {
      m_environs = environs;
    }

    #region Query

    public override NuGetPackage QueryPackage(PackageSpec pkgSpec)
    {
      // Ids are lower-cased here to match the folder names that InstallAsync writes.
      var root = Path.Combine(Location, pkgSpec.Id.ToLowerInvariant());
      if (!Directory.Exists(root))
        return null;

      // Scans the highest version first, so the result is the highest installed version the spec
      // matches.
      return QueryPackagesIn(root).OrderByDescending(p => p.NuGetVersion)
                                  .FirstOrDefault(p => pkgSpec.Matches(p));
    }

    /// <summary>
    /// Materialized at once, so callers do not read the disk lazily later.
    /// </summary>
    public override IEnumerable<NuGetPackage> QueryPackages()
      => Directory.GetDirectories(Location).SelectMany(QueryPackagesIn).ToList();

    static IEnumerable<NuGetPackage> QueryPackagesIn(string packageRoot)
    {
      foreach (var versionDir in Directory.GetDirectories(packageRoot))
      {
        // A version folder with no .nuspec is not reported as a package.
        var nuspec = Directory.GetFiles(versionDir, "*.nuspec").FirstOrDefault();
        if (nuspec is not null)
          yield return new NuGetPackage(new NuspecReader(nuspec), versionDir);
      }
    }

    #endregion

    #region Add and remove

    /// <summary>
    /// Blocks on the async install. If no source holds the spec, this throws, AddPackages stops,
    /// and PackagesAdded is not raised for packages already extracted.
    /// </summary>
    protected override NuGetPackage Install(PackageSpec spec, List<NuGetPackage> added)
      => TaskExtensions.RunSync(() => InstallAsync(spec, added))
         ?? throw new EnvironException($"Package {spec} was not found in the package sources");

    /// <summary>
    /// Removes only the version folder. An empty id folder left behind makes QueryPackage return
    /// null.
    /// </summary>
    protected override void Delete(NuGetPackage package) => Directory.Delete(package.Location, true);

    async Task<NuGetPackage> InstallAsync(PackageSpec spec, List<NuGetPackage> added)
    {
      // Each call, including each recursive dependency install, gets its own cache.
      using var cache = new SourceCacheContext();
      foreach (var repository in m_environs.GetRepositories())
      {
        var finder = await repository.GetResourceAsync<FindPackageByIdResource>().ConfigureAwait(false);
        IEnumerable<NuGetVersion> versions;
        try
        {
          // A source that fails at the protocol level is skipped and the next one is tried.
          versions = await finder.GetAllVersionsAsync(spec.Id, cache, NullLogger.Instance, CancellationToken.None).ConfigureAwait(false);
        }
        catch (FatalProtocolException)
        {
          continue;
        }

        // Prereleases are only considered when the spec names a version. For 1.0, 1.5 and 2.0-beta
        // with no version in the spec, 1.5 is tried first. A null version list falls through to
        // the next source.
        var version = versions?.Where(v => !v.IsPrerelease || spec.HasVersion)
                               .OrderByDescending(v => v)
                               .FirstOrDefault(v => spec.Matches(NuGetPackageVersion.CreateFrom(v)));
        if (version is null)
          continue;

        var identity = new PackageIdentity(spec.Id, version);
        using (var stream = new MemoryStream())
        {
          // A failed download moves on to the next source.
          if (!await finder.CopyNupkgToStreamAsync(identity.Id, identity.Version, stream, cache, NullLogger.Instance, CancellationToken.None).ConfigureAwait(false))
            continue;

          // Rewound so the archive reader starts at the beginning of the downloaded bytes.
          stream.Position = 0;
          // For example, id "Newtonsoft.Json" version 13.0.1 lands in newtonsoft.json/13.0.1, the
          // layout QueryPackage reads.
          var target = Path.Combine(Location, identity.Id.ToLowerInvariant(), identity.Version.ToNormalizedString().ToLowerInvariant());
          Directory.CreateDirectory(target);
          using var archive = new PackageArchiveReader(stream);
          // Drops packaging metadata parts. The .nuspec is kept so QueryPackagesIn can find the
          // package.
          var files = archive.GetFiles().Where(f => !f.EndsWith(".psmdcp") && !f.StartsWith("_rels/") && !f.StartsWith("package/") && f != "[Content_Types].xml");
          archive.CopyFiles(target, files, ExtractFile, NullLogger.Instance, CancellationToken.None);
        }

        // Re-read from disk. A null here returns null at once without trying later sources, so
        // Install throws.
        var package = QueryPackage(new PackageSpec(identity.Id, version.ToNormalizedString()));
        if (package is null)
          return null;
        // Added before its dependencies, so the event lists each package ahead of the ones it
        // pulled in.
        added.Add(package);

        // Dependencies of the package for the running framework come with it.
        foreach (var dependency in package.GetDependencies(RhinoCode.GetTargetRuntimeFramework()))
        {
          // Uses the range's minimum version, or an empty version when the range has no lower
          // bound. The recursive result is ignored, so a dependency that no source holds is
          // skipped without error.
          var depSpec = new PackageSpec(dependency.Id, dependency.VersionRange.MinVersion?.ToNormalizedString() ?? string.Empty);
          if (!Contains(depSpec))
            await InstallAsync(depSpec, added).ConfigureAwait(false);
        }
        return package;
      }
      return null;
    }

    static string ExtractFile(string sourceFile, string targetPath, Stream fileStream)
    {
      // Creates nested folders for entries in subpaths. File.Create overwrites an existing file.
      Directory.CreateDirectory(Path.GetDirectoryName(targetPath));
      using (var target = File.Create(targetPath))
        fileStream.CopyTo(target);
      return targetPath;
    }

    #endregion

    #region Contents

    public override IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec)
    {
      var package = QueryPackage(pkgSpec);
      if (package is null)
        return Enumerable.Empty<PackageSpec>();

      // Same minimum-version mapping as installation, for the running framework.
      return package.GetDependencies(RhinoCode.GetTargetRuntimeFramework())
                    .Select(d => new PackageSpec(d.Id, d.VersionRange.MinVersion?.ToNormalizedString() ?? string.Empty))
                    .ToList();
    }

    /// <summary>
    /// An uninstalled spec yields an empty list rather than null.
    /// </summary>
    public override IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture)
      => QueryPackage(pkgSpec)?.GetLibraries(framework, architecture) ?? Enumerable.Empty<string>();

    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec)
      => QueryPackage(pkgSpec)?.GetFiles() ?? Enumerable.Empty<string>();

    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path)
      => QueryPackage(pkgSpec)?.GetFiles(path) ?? Enumerable.Empty<string>();

    #endregion

    public override NuGetEnvironConnection Connect(ConnectionContext context) => new NuGetEnvironConnection(this, context);
  }

  /// <summary>
  /// A NuGet package extracted into a packages folder laid out as &lt;id&gt;/&lt;version&gt;/.
  /// </summary>
  public class NuGetPackage : Package
  {
    /// <summary>
    /// The base class gets the converted version. The raw NuGetVersion is kept for ordering in
    /// QueryPackage.
    /// </summary>
    public NuGetPackage(NuspecReader nuspec, string location)
      : base(nuspec.GetId(), NuGetPackageVersion.CreateFrom(nuspec.GetVersion()))
    {
      NuGetVersion = nuspec.GetVersion();
      Location = location;
      Title = nuspec.GetTitle() ?? string.Empty;
      Description = nuspec.GetDescription() ?? string.Empty;
      Authors = nuspec.GetAuthors() ?? string.Empty;
      // The license comes from the license URL. Fields the nuspec lacks become empty strings.
      License = nuspec.GetLicenseUrl() ?? string.Empty;
      Copyright = nuspec.GetCopyright() ?? string.Empty;
      Tags = nuspec.GetTags() ?? string.Empty;
      m_nuspec = nuspec;
    }

    readonly NuspecReader m_nuspec;

    public NuGetVersion NuGetVersion { get; }

    /// <summary>
    /// The folder the package is extracted into.
    /// </summary>
    public string Location { get; }

    /// <summary>
    /// The dependencies of the package for the given framework (the nearest group the package
    /// declares for it).
    /// </summary>
    public IEnumerable<NuGet.Packaging.Core.PackageDependency> GetDependencies(TargetFramework framework)
    {
      var groups = m_nuspec.GetDependencyGroups().ToArray();
      // Picks the dependency group NuGet considers nearest-compatible. With none, the result is
      // empty.
      var nearest = NuGetFrameworkUtility.GetNearest(groups, ToNuGetFramework(framework), g => g.TargetFramework);
      return nearest?.Packages ?? Enumerable.Empty<NuGet.Packaging.Core.PackageDependency>();
    }

    public override IEnumerable<string> GetLibraries(TargetFramework framework, TargetArchitecture architecture)
    {
      // The lib folder is read from disk on every call, with no caching.
      using var reader = new PackageFolderReader(Location);
      var groups = reader.GetLibItems().ToArray();
      var nearest = NuGetFrameworkUtility.GetNearest(groups, ToNuGetFramework(framework), g => g.TargetFramework);
      if (nearest is null)
        return Enumerable.Empty<string>();

      // Only .dll items are kept, made absolute against the package folder.
      return nearest.Items
                    .Where(i => i.EndsWith(".dll", StringComparison.OrdinalIgnoreCase))
                    .Select(i => Path.GetFullPath(Path.Combine(Location, i)))
                    .ToList();
    }

    public override IEnumerable<string> GetFiles()
      => Directory.Exists(Location)
         ? Directory.GetFiles(Location, "*", SearchOption.AllDirectories)
         : Enumerable.Empty<string>();

    public override IEnumerable<string> GetFiles(string path)
    {
      // A null path lists the whole package folder.
      var folder = Path.Combine(Location, path ?? string.Empty);
      return Directory.Exists(folder)
             ? Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
             : Enumerable.Empty<string>();
    }

    /// <summary>
    /// A null framework means the running runtime's framework.
    /// </summary>
    public static NuGetFramework ToNuGetFramework(TargetFramework framework)
      => NuGetFramework.Parse((framework ?? RhinoCode.GetTargetRuntimeFramework()).GetMoniker());
  }
}
