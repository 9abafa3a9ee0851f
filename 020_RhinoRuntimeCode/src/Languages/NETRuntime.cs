/*
 * Gives .NET-based runtimes a common base whose package management is handed to the NuGet user
 * environment. Every packaging member, whether it queries, adds, removes or resolves dependencies,
 * libraries and files, forwards its arguments unchanged to NuGetEnvirons.User and returns that
 * result. Package state therefore lives in that environment, not in this class, which has no
 * fields of its own.
 */
using System;
using System.Collections.Generic;

using NuGet.Common;
using NuGet.Frameworks;
using NuGet.Protocol.Core.Types;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Placeholders;
using Rhino.Runtime.Code.Environments;

using static Rhino.Runtime.Code.Diagnostics.DiagnosticUtilities;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Represents a Runtime based on the .NET platform.
  /// </summary>
  public abstract class NETRuntime : Runtime
  {
    /// <summary>
    /// Left empty, so a derived runtime that does not override Reload or Reset does nothing on
    /// these calls.
    /// </summary>
    public override void Reload()
    {
    }

    public override void Reset()
    {
    }
    
    #region Packaging
    
    /// <summary>
    /// The reported site state is read from the user environment each time rather than tracked by
    /// this runtime.
    /// </summary>
    public override PackageSiteState SiteState => NuGetEnvirons.User.SiteState;
    
    public override bool Contains(PackageSpec pkgSpec)
    {
      return NuGetEnvirons.User.Contains(pkgSpec);
    }
    
    public override IPackage QueryPackage(PackageSpec pkgSpec)
    {
      return NuGetEnvirons.User.QueryPackage(pkgSpec);
    }
    
    public override IEnumerable<IPackage> QueryPackages()
    {
      return NuGetEnvirons.User.QueryPackages();
    }
    
    public override IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return NuGetEnvirons.User.AddPackages(pkgSpecs);
    }
    
    /// <summary>
    /// The progress reporter is passed through, so any installation progress updates come from the
    /// user environment.
    /// </summary>
    public override IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return NuGetEnvirons.User.AddPackages(pkgSpecs, progress);
    }
    
    public override IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return NuGetEnvirons.User.RemovePackages(pkgSpecs);
    }
    
    public override IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return NuGetEnvirons.User.RemovePackages(pkgSpecs, progress);
    }
    
    public override IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec)
    {
      return NuGetEnvirons.User.GetPackageDependencies(pkgSpec);
    }
    
    /// <summary>
    /// Framework and architecture are passed through, so the user environment decides which library
    /// paths are returned for the package.
    /// </summary>
    public override IEnumerable<string> GetPackageLibraries(
      PackageSpec pkgSpec,
      TargetFramework framework,
      TargetArchitecture architecture)
    {
      return NuGetEnvirons.User.GetPackageLibraries(pkgSpec, framework, architecture);
    }
    
    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec)
    {
      return NuGetEnvirons.User.GetPackageFiles(pkgSpec);
    }
    
    /// <summary>
    /// The path is forwarded as given, and the user environment decides how it narrows the returned
    /// file list.
    /// </summary>
    public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path)
    {
      return NuGetEnvirons.User.GetPackageFiles(pkgSpec, path);
    }
    
    #endregion
  }
}
