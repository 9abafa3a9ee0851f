/*
 * Defines two abstract bases: Environs groups environments of one kind, and Environ is a single
 * environment that holds packages. Environs exposes Shared as its default Environ, and every
 * IPackageSite member on Environs forwards to Shared, so a subclass only has to supply that
 * environment to answer package queries. Each IEnvirons or IPackageSite member is implemented
 * explicitly and calls a typed public member, so callers using the interfaces get IEnviron and
 * IPackage results while subclasses work with their own TEnviron and TPackage types. Environs also
 * builds "#r" directive objects that tie package specs to this platform's family.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// Base for a platform's set of environments; subclasses supply Id, Shared and the abstract
  /// environment and directive members, and may override the virtual package members instead of
  /// forwarding them to Shared.
  /// </summary>
  public abstract class Environs<TEnviron, TPackageSpec, TPackage, TContext> : IEnvirons<TEnviron>
    where TEnviron : Environ<TPackage, TContext>
    where TPackageSpec : PackageSpec
    where TPackage : IPackage
    where TContext : IEnvironConnection
  {
    /// <summary>
    /// Id of this runtime platform.
    /// </summary>
    public abstract EnvironsIdentity Id { get; }

    /// <summary>
    /// Gets the shared environment container.
    /// </summary>
    public abstract TEnviron Shared { get; }

    /// <summary>
    /// Replaced wholesale by SetSearchPaths rather than edited in place, so an enumeration of
    /// SearchPaths taken earlier keeps the list it started with.
    /// </summary>
    protected List<string> m_searchPaths = new List<string>();

    public abstract IEnumerable<TEnviron> QueryEnvirons();
    public abstract TEnviron OfIdentity(string environId);
    public abstract TEnviron CreateEnviron(string environId);
    public abstract bool DeleteEnviron(TEnviron environ);
    public abstract IEnumerable<PackageSpecDirective> GetDirectives(string directiveText);
    public abstract IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<IPackageInfo> pkgInfos);
    public abstract IEnumerable<PackageSpecDirective> GetDirectives(IEnumerable<PackageSpec> pkgSpecs);
    public abstract TContext Connect(ConnectionContext context);

    #region IEnvirons Members

    /// <summary>
    /// The interface members below map typed results back to IEnviron and IEnvironConnection so
    /// they fit the non-generic IEnvirons contract.
    /// </summary>
    IEnviron IEnvirons.Shared => Shared;

    IEnumerable<IEnviron> IEnvirons.QueryEnvirons()
    {
      return QueryEnvirons().Cast<IEnviron>();
    }

    IEnviron IEnvirons.OfIdentity(string environId)
    {
      return OfIdentity(environId);
    }

    IEnviron IEnvirons.CreateEnviron(string environId)
    {
      return CreateEnviron(environId);
    }

    /// <summary>
    /// The 'as' cast yields null both for a null argument and for an environment of another type,
    /// so both cases throw ArgumentTypeException instead of reaching the typed DeleteEnviron.
    /// </summary>
    bool IEnvirons.DeleteEnviron(IEnviron environ)
    {
      var typedEnviron = environ as TEnviron;
      if (typedEnviron != null)
        return DeleteEnviron(typedEnviron);
      throw new ArgumentTypeException(nameof(environ), typeof(TEnviron));
    }

    public IEnumerable<string> SearchPaths => m_searchPaths;

    /// <summary>
    /// Drops repeated entries and keeps the first occurrence in input order; with default string
    /// equality, so paths that differ only in case or a trailing separator both stay. For example,
    /// a, b, a gives a, b.
    /// </summary>
    public virtual void SetSearchPaths(IEnumerable<string> paths)
    {
      if (paths == null)
        throw new ArgumentNullException(nameof(paths));

      m_searchPaths = new List<string>();
      foreach (var path in paths)
      {
        if (m_searchPaths.Contains(path))
          continue;

        m_searchPaths.Add(path);
      }
    }

    /// <summary>
    /// Null, empty or whitespace-only text returns an empty sequence here, so subclass parsers are
    /// never called with blank input through the interface.
    /// </summary>
    IEnumerable<PackageSpecDirective> IEnvirons.GetDirectives(string directiveText)
    {
      if (string.IsNullOrWhiteSpace(directiveText))
        return Enumerable.Empty<PackageSpecDirective>();

      return GetDirectives(directiveText);
    }

    /// <inheritdoc/>
    IEnvironConnection IEnvirons.Connect(ConnectionContext context)
    {
      return Connect(context);
    }

    #endregion

    #region IPackageSite Members

    /// <summary>
    /// The package-site members from here down forward to Shared unless a subclass overrides them.
    /// </summary>
    public virtual PackageSiteState SiteState => Shared.SiteState;

    public bool Contains(PackageSpec pkgSpec)
    {
      return Shared.Contains(pkgSpec);
    }

    IPackage IPackageSite.QueryPackage(PackageSpec pkgSpec)
    {
      return QueryPackage(pkgSpec);
    }

    public virtual TPackage QueryPackage(PackageSpec pkgSpec)
    {
      return Shared.QueryPackage(pkgSpec);
    }

    /// <summary>
    /// Re-yields each item lazily, so Shared is not queried until the result is enumerated.
    /// </summary>
    IEnumerable<IPackage> IPackageSite.QueryPackages()
    {
      foreach (var package in QueryPackages())
        yield return package;
    }

    public virtual IEnumerable<TPackage> QueryPackages()
    {
      return Shared.QueryPackages();
    }

    /// <summary>
    /// Casts the typed sequence to IEnumerable&lt;IPackage&gt; rather than copying it, so any
    /// laziness in the subclass result is kept.
    /// </summary>
    IEnumerable<IPackage> IPackageSite.AddPackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return (IEnumerable<IPackage>)AddPackages(pkgSpecs);
    }

    public virtual IEnumerable<TPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return Shared.AddPackages(pkgSpecs);
    }

    IEnumerable<IPackage> IPackageSite.AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return (IEnumerable<IPackage>)AddPackages(pkgSpecs, progress);
    }

    public virtual IEnumerable<TPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return Shared.AddPackages(pkgSpecs, progress);
    }

    IEnumerable<IPackage> IPackageSite.RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return (IEnumerable<IPackage>)RemovePackages(pkgSpecs);
    }

    public virtual IEnumerable<TPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return Shared.RemovePackages(pkgSpecs);
    }

    IEnumerable<IPackage> IPackageSite.RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return (IEnumerable<IPackage>)RemovePackages(pkgSpecs, progress);
    }

    public virtual IEnumerable<TPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return Shared.RemovePackages(pkgSpecs, progress);
    }

    public virtual IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec)
    {
      return Shared.GetPackageDependencies(pkgSpec);
    }

    public virtual IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture)
    {
      return Shared.GetPackageLibraries(pkgSpec, framework, architecture);
    }

    public virtual IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec)
    {
      return Shared.GetPackageFiles(pkgSpec);
    }

    public virtual IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path)
    {
      return Shared.GetPackageFiles(pkgSpec, path);
    }

    #endregion

    /// <summary>
    /// Only specs with a path become directives; the rest are skipped. The path itself is the
    /// directive's package text, and the HashSet drops directives equal under
    /// PackageSpecDirective's equality, so an empty input or one with no paths gives an empty set.
    /// </summary>
    protected IEnumerable<PackageSpecDirective> GetDirectivesFromPackagePathSpecs(IEnumerable<PackageSpec> pkgSpecs)
    {
      var uniqueDirectives = new HashSet<PackageSpecDirective>();
      foreach (var pkgSpec in pkgSpecs)
      {
        string path;
        if (!pkgSpec.TryGetPath(out path))
          continue;

        var directive = CreateDirectiveOfFamily(pkgSpec, path);

        uniqueDirectives.Add(directive);
      }

      return uniqueDirectives;
    }

    /// <summary>
    /// Both overloads target the family of this platform's taxon rather than the exact Id, then
    /// wrap the specs, this Environs and the "#r" text in one directive.
    /// </summary>
    protected PackageSpecDirective CreateDirectiveOfFamily(PackageSpec pkgSpec, string pkgSpecsText)
    {
      var environSpec = new EnvironsSpec(Id.Taxon.OfFamily);
      var directiveText = GetDirectiveText(environSpec, pkgSpecsText);
      return new PackageSpecDirective(this, new PackageSpecSet(environSpec, pkgSpec), directiveText);
    }

    protected PackageSpecDirective CreateDirectiveOfFamily(IEnumerable<PackageSpec> pkgSpecs, string pkgSpecsText)
    {
      var environSpec = new EnvironsSpec(Id.Taxon.OfFamily);
      var directiveText = GetDirectiveText(environSpec, pkgSpecsText);
      return new PackageSpecDirective(this, new PackageSpecSet(environSpec, pkgSpecs), directiveText);
    }

    /// <summary>
    /// Builds the text as #r, a space, then in double quotes the taxon's normalized id, a colon, a
    /// space and the package text. With a normalized id X and text Y the result is #r "X: Y"; null
    /// text gives #r "X: ".
    /// </summary>
    protected string GetDirectiveText(EnvironsSpec envSpec, string pkgSpecsText)
    {
      var directive = new StringBuilder("#r ");

      directive.Append('"');
      directive.Append(envSpec.Taxon.NormalizedId);
      directive.Append(": ");
      directive.Append(pkgSpecsText ?? string.Empty);
      directive.Append('"');

      return directive.ToString();
    }
  }

  /// <summary>
  /// Base for a single environment: every package operation is abstract, and equality and hashing
  /// depend on Id alone.
  /// </summary>
  public abstract class Environ<TPackage, TContext> : IEnviron
    where TPackage : IPackage
    where TContext : IEnvironConnection
  {

    #region IEnviron Members

    public abstract string Id { get; }
    public abstract string Location { get; }

    public abstract event EnvironEventHandler<PackagesEventArgs> PackagesAdded;
    public abstract event EnvironEventHandler<PackagesEventArgs> PackagesRemoved;

    #endregion

    #region IPackageSite Members

    public abstract PackageSiteState SiteState { get; }

    public abstract bool Contains(PackageSpec pkgSpec);
    IPackage IPackageSite.QueryPackage(PackageSpec pkgSpec)
    {
      return QueryPackage(pkgSpec);
    }

    public abstract TPackage QueryPackage(PackageSpec pkgSpec);

    IEnumerable<IPackage> IPackageSite.QueryPackages()
    {
      return (IEnumerable<IPackage>)QueryPackages();
    }

    public abstract IEnumerable<TPackage> QueryPackages();

    IEnumerable<IPackage> IPackageSite.AddPackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return (IEnumerable<IPackage>)AddPackages(pkgSpecs);
    }

    public abstract IEnumerable<TPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs);
    
    IEnumerable<IPackage> IPackageSite.AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return (IEnumerable<IPackage>)AddPackages(pkgSpecs, progress);
    }

    public abstract IEnumerable<TPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress);

    IEnumerable<IPackage> IPackageSite.RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
    {
      return (IEnumerable<IPackage>)RemovePackages(pkgSpecs);
    }

    public abstract IEnumerable<TPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs);

    IEnumerable<IPackage> IPackageSite.RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
    {
      return (IEnumerable<IPackage>)RemovePackages(pkgSpecs, progress);
    }

    public abstract IEnumerable<TPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress);

    public abstract IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec);

    public abstract IEnumerable<string> GetPackageLibraries(PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture);
    public abstract IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec);
    public abstract IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path);

    #endregion

    /// <inheritdoc/>
    IEnvironConnection IEnviron.Connect(ConnectionContext context)
    {
      return Connect(context);
    }

    public abstract TContext Connect(ConnectionContext context);

    /// <summary>
    /// Defined through == so the two operators cannot disagree.
    /// </summary>
    public static bool operator !=(Environ<TPackage, TContext> left, IEnviron right)
    {
      return !(left == right);
    }

    public static bool operator ==(Environ<TPackage, TContext> left, IEnviron right)
    {
      // The object cast stops this check from calling the operator itself; a null left side equals
      // only a null right side.
      if ((object) left == null)
        return right == null;

      return left.Equals(right);
    }

    /// <summary>
    /// Compares Id only, so two environments with the same Id but different Location are equal, in
    /// line with GetHashCode.
    /// </summary>
    public virtual bool Equals(IEnviron other)
    {
      if (other == null)
        return false;

      return Id == other.Id;
    }

    public override bool Equals(object obj)
    {
      if (obj == null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      // A non-IEnviron object becomes null through the cast and so compares unequal.
      return Equals(obj as IEnviron);
    }

    public override int GetHashCode()
    {
      return Id.GetHashCode();
    }

    public override string ToString()
    {
      // For example an Id of "default" with an empty Location gives "default" @ followed by
      // nothing.
      return $"\"{Id}\" @ {Location}";
    }
  }

  /// <summary>
  /// Each context creates its own ContextOptions, so settings on one connection do not carry over
  /// to another.
  /// </summary>
  public class ConnectionContext
  {
    public ContextOptions Options { get; } = new ContextOptions();
  }
}
