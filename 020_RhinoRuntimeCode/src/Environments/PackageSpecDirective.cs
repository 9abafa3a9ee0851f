using System;
using System.Collections.Generic;
using System.Linq;
using JetBrains.Annotations;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Inspection;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// Package requirements parsed from script text for one environment; equality and hashing use
    /// the text only.
    /// </summary>
    public class PackageSpecDirective : IEquatable<PackageSpecDirective>
    {
        [NotNull] public IEnvirons Environs { get; }
        [NotNull] public PackageSpecSet SpecSet { get; }
        [NotNull] public string Text { get; }

        public PackageSpecDirective([NotNull] IEnvirons environs, [NotNull] PackageSpecSet pkgSpecs,
            [NotNull] string text)
        {
            if (environs == null) throw new ArgumentNullException(nameof(environs));
            if (pkgSpecs == null) throw new ArgumentNullException(nameof(pkgSpecs));
            if (text == null) throw new ArgumentNullException(nameof(text));
            
            SpecSet = pkgSpecs;
            Environs = environs;
            Text = text;
        }

        [NotNull, ItemNotNull]
        public virtual IEnumerable<IPackage> QueryPackages([CanBeNull] IPathResolver resolver)
        {
            // Queries the shared environ only; specs with no installed match are dropped by
            // OfType.
            return ResolvePackageSpecs(resolver).Select(ps => Environs.Shared.QueryPackage(ps)).OfType<IPackage>();
        }

        /// <summary>
        /// Queries packages relative to an environ, usually a sandbox. Prefer using this to <see cref="QueryPackages(IPathResolver)"/>.
        /// </summary>
        /// <param name="code">Code to specify whether to query from the shared or a sandbox environ.</param>
        /// <param name="resolver">The path resolver for the code.</param>
        [NotNull, ItemNotNull]
        public virtual IEnumerable<IPackage> QueryPackages([NotNull] Code code, [CanBeNull] IPathResolver resolver)
        {
            var environ = GetTargetEnviron(code);
            return ResolvePackageSpecs(resolver).Select(ps => environ.QueryPackage(ps)).OfType<IPackage>();
        }

        [NotNull, ItemNotNull]
        public virtual IEnumerable<PackageSpec> ResolvePackageSpecs([CanBeNull] IPathResolver resolver)
        {
            return ResolvePackageSpecs(InspectPackageSpecs(SpecSet), resolver);
        }

        /// <summary>
        /// Get the environ to query packages relative to. If the code belongs to the Environs
        /// of this directive, use its environ, otherwise use the shared one.
        /// </summary>
        /// <returns>code?.Environ or Environs.Shared</returns>
        [NotNull]
        public IEnviron GetTargetEnviron([CanBeNull] Code code)
        {
            // Reference comparison: the code's own environ is used only when its language holds
            // this very Environs instance.
            if (ReferenceEquals(Environs, code?.Language.Environs))
            {
                // A matching code with no environ of its own falls back to the shared one.
                return code?.Environ ?? Environs.Shared;
            }

            return Environs.Shared;
        }

        public bool Satisfies([NotNull] PackageSpecSet packageSpecSet)
        {
            if (packageSpecSet == null)
                throw new ArgumentNullException(nameof(packageSpecSet));

            // The environment spec must match, and every requested package must match something in
            // this directive's set.
            return SpecSet.EnvironsSpec.Matches(packageSpecSet.EnvironsSpec) &&
                   packageSpecSet.All(ps => SpecSet.Matches(ps));
        }

        [NotNull, ItemNotNull]
        protected static IEnumerable<PackageSpec> ResolvePackageSpecs(
            [NotNull, ItemNotNull] IEnumerable<PackageSpec> specs,
            [CanBeNull] IPathResolver resolver)
        {
            foreach (var pkgSpec in specs)
            {
                // Specs whose path cannot be resolved, or all of them when there is no resolver,
                // are passed through unchanged, so the count never drops.
                if (resolver != null && pkgSpec.TryResolvePath(resolver, out var resolvedPkgSpec))
                    yield return resolvedPkgSpec;
                else
                    yield return pkgSpec;
            }
        }

        [NotNull, ItemNotNull]
        protected static IEnumerable<PackageSpec> InspectPackageSpecs([NotNull, ItemNotNull] IEnumerable<PackageSpec> pkgSpecs)
        {
            // The set removes duplicate specs, including ones that become equal after inspection.
            var specs = new HashSet<PackageSpec>();
            foreach (var pkgSpec in pkgSpecs)
            {
                var spec = pkgSpec;
                // With no inspectors every spec is kept; otherwise a spec is kept, possibly
                // replaced, only when the inspector returns true.
                if (Inspector.Inspectors?.InspectPackage(pkgSpec, out spec) ?? true) specs.Add(spec);
            }

            return specs;
        }

        #region IEquatable members

        public virtual bool Equals(PackageSpecDirective other)
        {
            if (other == null)
                return false;

            // Ordinal, case-sensitive text comparison; the environment and spec set are not
            // compared.
            return Text.Equals(other.Text);
        }

        /// <inheritdoc />
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            return Equals(obj as PackageSpecDirective);
        }

        /// <inheritdoc />
        public override int GetHashCode()
        {
            return Text.GetHashCode();
        }

        #endregion
    }
}
