/*
 * Describes package environments and the operations on the packages they hold. An environment and
 * the collection that owns it are both package sites, so each can list, add and remove packages,
 * optionally with progress reporting. The collection also hands out a shared environment, creates,
 * finds and deletes others, and keeps search paths. Connections are obtained with a
 * ConnectionContext and run local or provider package queries under a CancellationToken.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// Handlers receive an environment alongside the event arguments, so one handler can tell several
  /// environments apart.
  /// </summary>
  public delegate void EnvironEventHandler<TEventArgs>(IEnviron environ, TEventArgs args) where TEventArgs : EventArgs;

  public interface IEnviron : IPackageSite
  {
    string Id { get; }
    string Location { get; }

    event EnvironEventHandler<PackagesEventArgs> PackagesAdded;
    event EnvironEventHandler<PackagesEventArgs> PackagesRemoved;

    IEnvironConnection Connect(ConnectionContext context);
  }

  public interface IEnvirons : IPackageSite
  {
    EnvironsIdentity Id { get; }

    IEnviron Shared { get; }

    IEnumerable<IEnviron> QueryEnvirons();
    IEnviron OfIdentity(string environId);
    IEnviron CreateEnviron(string environId);
    bool DeleteEnviron(IEnviron environ);

    IEnumerable<string> SearchPaths { get; }
    void SetSearchPaths(IEnumerable<string> paths);

    /// <summary>
    /// Package directives can be built from raw spec text, from package infos, or from package
    /// specs.
    /// </summary>
    IEnumerable<PackageSpecDirective> GetDirectives(string packageSpecText);
    IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<IPackageInfo> pkgInfos);
    IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<PackageSpec> pkgSpecs);

    IEnvironConnection Connect(ConnectionContext context);
  }

  /// <summary>
  /// The new members narrow return and parameter types to TEnviron. They hide the IEnvirons members
  /// rather than replacing them, so an implementation must still supply the untyped ones, typically
  /// by explicit interface implementation.
  /// </summary>
  public interface IEnvirons<TEnviron>
    : IEnvirons, IPackageSite
    where TEnviron : IEnviron
  {
    new TEnviron Shared { get; }

    new IEnumerable<TEnviron> QueryEnvirons();
    new TEnviron CreateEnviron(string id);
    new bool DeleteEnviron(TEnviron environ);
  }

  /// <summary>
  /// IDisposable, so wrap a connection in a using block; every query accepts a CancellationToken
  /// for cancelling a lookup.
  /// </summary>
  public interface IEnvironConnection : IDisposable
  {
    bool RequiresWeb { get; }

    IEnumerable<IPackageInfo> QueryLocal(CancellationToken token);
    IEnumerable<IPackageInfo> QueryLocal(IEnumerable<PackageSpec> specs, CancellationToken token);
    IEnumerable<IPackageInfo> Query(IEnumerable<PackageSpec> specs, EnvironQueryOptions options, CancellationToken token);
  }

  public enum PackageAvailability
  {
    Available,
    AvailableOnProvider,
    AvailableUpgradeOnProvider,
    AvailableOnPlatform,
    AvailableOnHost
  };

  /// <summary>
  /// Valid is the first member and so the zero default of an uninitialized field.
  /// </summary>
  public enum PackageSiteState
  {
    Valid,
    CorruptOnInit,
    CorruptOnAddPackage,
    CorruptOnRemovePackage
  };

  public interface IPackageByPathInfo
    : IPackageInfo, IEquatable<IPackageInfo>, IComparable<IPackageInfo>
  {
    string Location { get; }
  }
  /// <summary>
  /// Equality and ordering are declared against IPackageInfo, so infos of different implementing
  /// types can be compared with one another.
  /// </summary>
  public interface IPackageInfo
    : IEquatable<IPackageInfo>, IComparable<IPackageInfo>
  {
    string Id { get; }
    PackageVersion Version { get; }
    TargetArchitecture Architecture { get; }
    PackageAvailability Availability { get; }

    string Title { get; }
    string Description { get; }
    string Authors { get; }
    string License { get; }
    string Copyright { get; }
    string Tags { get; }
  }
  public interface IPackage
    : IPackageInfo, IEquatable<IPackageInfo>, IComparable<IPackageInfo>
  {
    IEnumerable<string> GetLibraries(TargetFramework framework, TargetArchitecture architecture);
    IEnumerable<string> GetFiles();
    IEnumerable<string> GetFiles(string path);
  }

  /// <summary>
  /// Add and remove each return the affected packages as IPackage and come in two forms, the second
  /// taking an IProgress&lt;ProgressReport&gt; for progress updates.
  /// </summary>
  public interface IPackageSite
  {
    PackageSiteState SiteState { get; }
    IEnumerable<IPackage> QueryPackages();
    bool Contains(PackageSpec pkgSpec);
    IPackage QueryPackage(PackageSpec pkgSpec);

    IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs);
    IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress);
    IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs);
    IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress);

    IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec);
    IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture);
    IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec);
    IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path);
  }

  public interface ICodePackageSpecifier : ICodeSpecifier<PackageSpecifierResult>, ICodeSpecifier
  {
    new PackageSpecifierResult Specify(ICode code, PackageSpecSet pkgSpecs);
    new PackageSpecifierResult Specify(ICode code, PackageSpecDirective directive);
  }
}
#pragma warning restore CS1591, CS1572, CS1573
