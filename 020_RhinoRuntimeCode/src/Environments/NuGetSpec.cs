using NuGet.Versioning;
using NuGet.Packaging.Core;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>A package specification for a locally installed package.</summary>
    internal class NuGetSpec : PackageSpec
    {
        /// <summary>The <see cref="NuGet.Versioning.NuGetVersion"/> representing the version.</summary>
        public NuGetVersion NuGetVersion { get; private set; }

        /// <summary>A strongly typed package identity.</summary>
        /// <remarks>This is to be used by the facade.</remarks>
        public PackageIdentity NuGetPackageId { get; private set; }

        /// <summary>Create a new instance of a package specification.</summary>
        /// <param name="spec">The package specification to specify.</param>
        public NuGetSpec(string spec)
            : base(spec)
        {
            // Both constructors call this after the base has set Id and Version, which it reads.
            SetNuGet();
        }

        /// <summary>A new specification object from another specification.</summary>
        /// <param name="pkgSpec">The specification to set the new <see cref="NuGetSpec"/> from.</param>
        public NuGetSpec(PackageSpec pkgSpec)
            : base(pkgSpec)
        {
            SetNuGet();
        }

        /// <summary>Does the specification match the provided version?</summary>
        /// <param name="version">The version to check against.</param>
        /// <returns>Whether the version matches under the <see cref="PackageSpec.CompareRule"/>.</returns>
        public bool Matches(NuGetVersion version)
        {
            // Matching is delegated to the base version rules by wrapping the NuGet version, so
            // CompareRule applies the same way as for plain specs.
            return Version.Matches(new PackageVersion(version), CompareRule);
        }

        #region Private members

        /// <summary>Sets the NuGet information.</summary>
        private void SetNuGet()
        {
            // Wildcard parts are stripped before parsing, since NuGetVersion cannot parse them;
            // the dotted form is removed first so no trailing dot is left behind.
            var n = Version.ToString().Replace("." + s_any, string.Empty).Replace(s_any, string.Empty);

            // A version that was only a wildcard, or empty, becomes an empty string here and would
            // not parse.
            if (string.IsNullOrWhiteSpace(n))
            {
                // An all-wildcard version maps to version 0, so the package identity always
                // carries a parsable version.
                NuGetVersion = new NuGetVersion("0");
            }
            else
            {
                NuGetVersion = new NuGetVersion(n);
            }

            // The identity is rebuilt from the parsed version, so it must follow the version
            // assignment above.
            NuGetPackageId = new PackageIdentity(Id, NuGetVersion);
        }

        #endregion Private members
    }
}
