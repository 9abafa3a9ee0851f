using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// An environ whose packages lie in one folder. A package it lacks is installed into the folder
  /// from the environ's sources, with its dependencies; each call that adds or removes packages
  /// raises one event naming them.
  /// </summary>
  public abstract class FolderEnviron<TPackage, TContext> : Environ<TPackage, TContext>
    where TPackage : class, IPackage
    where TContext : IEnvironConnection
  {
    protected FolderEnviron(string id, string location)
    {
      Id = id;
      Location = location;
      Directory.CreateDirectory(Location);
    }

    public override string Id { get; }
    public override string Location { get; }

    public override event EnvironEventHandler<PackagesEventArgs> PackagesAdded;
    public override event EnvironEventHandler<PackagesEventArgs> PackagesRemoved;

    public override PackageSiteState SiteState { get; } = PackageSiteState.Valid;

    public override bool Contains(PackageSpec pkgSpec) => QueryPackage(pkgSpec) is not null;

    public override IEnumerable<TPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs)
      => AddPackages(pkgSpecs, null);

    /// <summary>
    /// Installs each package that is not here yet, with its dependencies, and returns the
    /// packages that stand for the specs.
    /// </summary>
    public override IEnumerable<TPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      var specs = pkgSpecs.ToArray();
      var result = new List<TPackage>();
      var added = new List<TPackage>();
      for (int i = 0; i < specs.Length; i++)
      {
        progress?.Report(new ProgressReport((float)i / specs.Length, $"Installing {specs[i]}"));
        result.Add(QueryPackage(specs[i]) ?? Install(specs[i], added));
      }
      progress?.Report(new ProgressReport(1f, "Packages installed"));

      if (added.Count > 0)
        PackagesAdded?.Invoke(this, new PackagesEventArgs(added));
      return result;
    }

    /// <summary>
    /// Installs the package the spec names, and the dependencies the folder lacks, adding each
    /// package installed to <paramref name="added"/>; throws an <see cref="EnvironException"/>
    /// when no source holds it.
    /// </summary>
    protected abstract TPackage Install(PackageSpec spec, List<TPackage> added);

    public override IEnumerable<TPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
      => RemovePackages(pkgSpecs, null);

    public override IEnumerable<TPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      var removed = new List<TPackage>();
      foreach (var spec in pkgSpecs)
      {
        var package = QueryPackage(spec);
        if (package is null)
          continue;

        Delete(package);
        removed.Add(package);
      }

      if (removed.Count > 0)
        PackagesRemoved?.Invoke(this, new PackagesEventArgs(removed));
      return removed;
    }

    /// <summary>
    /// Deletes the installed package's files from the folder.
    /// </summary>
    protected abstract void Delete(TPackage package);
  }
}
