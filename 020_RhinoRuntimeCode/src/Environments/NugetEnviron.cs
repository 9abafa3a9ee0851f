/*
 * Manages NuGet packages kept in a folder on disk, by default the user's global packages folder
 * under the profile's .nuget directory. Queries read every .nuspec file below that folder into
 * NugetPackage objects. Adding a package first checks whether a matching one is already on disk;
 * otherwise it resolves a concrete version against the public NuGet V3 feed, downloads the package
 * into the same folder and raises PackageInstalled. The network work is asynchronous but is waited
 * on, so AddPackage and AddPackages block the caller until the download finishes.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NuGet.Common;
using NuGet.Packaging;
using NuGet.Packaging.Core;
using NuGet.Protocol;
using NuGet.Protocol.Core.Types;
using NuGet.Versioning;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Environments
{
  public class NugetEnviron : Environ<NugetPackage>
  {
    #region Static
    public static string NugetGlobalPath
    {
      get;
    } = Path.Combine(RhinoCode.UserProfile, ".nuget");

    public static string NugetGlobalPackagesPath
    {
      get;
    } = Path.Combine(RhinoCode.UserProfile, ".nuget/packages");

    /// <summary>
    /// Runs once before the type is first used, so both default folders exist before any instance
    /// scans or downloads into them.
    /// </summary>
    static NugetEnviron()
    {
      if (!Directory.Exists(NugetGlobalPath))
        Directory.CreateDirectory(NugetGlobalPath);

      if (!Directory.Exists(NugetGlobalPackagesPath))
        Directory.CreateDirectory(NugetGlobalPackagesPath);
    }
    #endregion

    public string NugetPackagesPath
    {
      get;
    }

    #region Constructors
    public NugetEnviron() : this(NugetGlobalPackagesPath, "global")
    {
    }

    /// <summary>
    /// nugetPath is the folder that queries scan and that downloads land in; id becomes the Id this
    /// environment reports.
    /// </summary>
    public NugetEnviron(string nugetPath, string id)
    {
      NugetPackagesPath = nugetPath;
      Id = id;
    }
    #endregion

    #region Overrides
    public override event EnvironEventHandler<PackageInstalledEventArgs> PackageInstalled;
    public override event EnvironEventHandler<PackageRemovedEventArgs> PackageRemoved;
    public override event EnvironEventHandler<PackagesRestoredEventArgs> PackagesRestored;

    public override string Id
    {
      get;
    }
    public override string Location => NugetPackagesPath;

    /// <summary>
    /// Lazily yields one package per .nuspec found anywhere below packageRoot, so a folder holding
    /// several versions yields several packages.
    /// </summary>
    IEnumerable<NugetPackage> QueryPackagesInPath(string packageRoot)
    {
      foreach (var nuspecFilePath in Directory.GetFiles(packageRoot, "*.nuspec", SearchOption.AllDirectories))
        yield return new NugetPackage(new NuspecReader(nuspecFilePath));
    }

    /// <summary>
    /// Treats each direct subfolder as one package id and collects every version found under it
    /// into a list, so the whole folder is read before this returns.
    /// </summary>
    public override IEnumerable<NugetPackage> QueryPackages()
    {
      var pkgs = new List<NugetPackage>();

      foreach (var rootPath in Directory.GetDirectories(NugetPackagesPath))
        foreach (var pkg in QueryPackagesInPath(rootPath))
          pkgs.Add(pkg);

      return pkgs;
    }

    public override NugetPackage QueryPackage(PackageSpec pkgSpec)
    {
      // 'global' NuGet packages are always kept lower-cased.
      var packageRoot = Path.Combine(NugetPackagesPath, pkgSpec.Id.ToLower());
      // Versions are tried newest first, so the highest one that pkgSpec.Matches accepts is
      // returned; with 1.0.0 and 2.1.0 on disk and a spec both satisfy, 2.1.0 wins. A missing id
      // folder gives null.
      if (Directory.Exists(packageRoot))
        foreach (var pkg in QueryPackagesInPath(packageRoot).OrderByDescending(p => p.Version))
        {
          if (pkgSpec.Matches(pkg))
            return pkg;
        }

      return null;
    }

    public override bool Contains(PackageSpec pkgSpec)
    {
      return null != QueryPackage(pkgSpec);
    }

    /// <summary>
    /// Resolves spec to one concrete PackageIdentity, downloads that package into environ's folder,
    /// and reads its nuspec back into a NugetPackage.
    /// </summary>
    async static Task<NugetPackage> InstallAsync(NugetEnviron environ, NuGetSpec spec)
    {
      var nugetPath = environ.NugetPackagesPath;
      var pkgId = new PackageIdentity(spec.Id, spec.NuGetVersion);

      var source = Repository.Factory.GetCoreV3("https://api.nuget.org/v3/index.json");
      var pkgResources = source.GetResource<DownloadResource>();
      var findPkgRes = source.GetResource<FindPackageByIdResource>();

      // An exact-version spec is downloaded as given; every other rule first fetches the list of
      // versions the feed offers.
      if (PackageSpec.VersionCompareRule.Equals != spec.CompareRule)
      {
        IEnumerable<NuGetVersion> availVers;
        using (var versCache = new SourceCacheContext())
          availVers = Task.Run(() => findPkgRes.GetAllVersionsAsync(pkgId.Id, versCache, NullLogger.Instance, CancellationToken.None)).GetAwaiter().GetResult();

        // If the feed lists no versions, pkgId keeps the requested version. Otherwise the highest
        // allowed version is picked: with 1.0, 1.5 and 2.0 available and NewerThan 1.5, only 2.0
        // qualifies.
        if (availVers.Any())
          switch (spec.CompareRule)
          {
            case PackageSpec.VersionCompareRule.Any:
              pkgId = new PackageIdentity(pkgId.Id, availVers.OrderByDescending(v => v).First());
              break;
            case PackageSpec.VersionCompareRule.NewerThanOrEquals:
              pkgId = new PackageIdentity(pkgId.Id, availVers.Where(v => v >= spec.NuGetVersion).OrderByDescending(v => v).First());
              break;
            case PackageSpec.VersionCompareRule.NewerThan:
              pkgId = new PackageIdentity(pkgId.Id, availVers.Where(v => v > spec.NuGetVersion).OrderByDescending(v => v).First());
              break;
            // Equals never reaches this switch, so any rule not listed above ends here with an
            // exception naming the id, rule and version.
            default:
              throw new System.Exception($"Can not find package matching {spec.Id}{PackageSpec.GetCompareRuleString(spec.CompareRule)}{spec.NuGetVersion}");
          }
      }

      using (var nuspecStream = new MemoryStream())
      {
        // nugetPath is passed as the global packages folder for the download; the result is
        // disposed once its nuspec has been read.
        using (var cacheContext = new SourceCacheContext() { DirectDownload = false })
        using (var pkgDownload = await pkgResources.GetDownloadResourceResultAsync(pkgId, new PackageDownloadContext(cacheContext), nugetPath, NullLogger.Instance, CancellationToken.None))
          return new NugetPackage(new NuspecReader(pkgDownload.PackageReader.GetNuspecFile()));
      }
    }

    public override void AddPackage(PackageSpec pkgSpec)
    {
      // A package already present is left alone and raises no event; PackageInstalled fires only
      // after a download succeeds.
      if (!Contains(pkgSpec))
      {
        var spec = new NuGetSpec(pkgSpec);
        // Task.Run moves the async install off the caller's context before the call blocks on its
        // result.
        var pkg = Task.Run(async () => await InstallAsync(this, spec)).GetAwaiter().GetResult();

        PackageInstalled?.Invoke(this, new PackageInstalledEventArgs(pkg));
      }
    }

    public override void AddPackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      foreach (var pkgSpec in pkgSpecs)
      {
        // Any failure is rethrown with the failing spec in the message and the original as inner
        // exception, which ends the loop, so later specs are not installed.
        try
        {
          if (!Contains(pkgSpec))
            AddPackage(pkgSpec);
        }
        catch (System.Exception exception)
        {
          throw new System.Exception($"Error installing nuget package {pkgSpec}", exception);
        }
      }
    }

    public override void RemovePackage(PackageSpec pkgSpec)
    {
      throw new System.NotImplementedException();
    }

    public override void RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      throw new System.NotImplementedException();
    }
    #endregion
  }
}
